''' <summary>
''' The About window of an add-in: the name, version and assembly path of the add-in it is given
''' (the name also gives the caption "name Info"), and OK, which unloads the window. A part's
''' ctrlAbout inherits it.
''' </summary>
Public Class ctrlAddinAbout
    Inherits ctrlPWBase

    ''' <summary>
    ''' Set from the event sink in IPACTwareControl_Initialise; btOK_Click relies on it, so
    ''' Initialise must run before OK is used.
    ''' </summary>
    Private m_PWWindow As PWID.IPACTwareWindow
    Private lblTitle As New Label With {.Name = "lblTitle", .Left = 12, .Top = 12, .Width = 416, .Height = 24, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Private txtVersion As New TextBox With {.Name = "txtVersion", .ReadOnly = True, .Left = 70, .Top = 44, .Width = 100}
    Private txtPath As New TextBox With {.Name = "txtPath", .ReadOnly = True, .Left = 70, .Top = 72, .Width = 358, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    ''' <summary>
    ''' Anchored bottom-right so OK stays in the corner when the window widens, while the title and
    ''' path boxes stretch.
    ''' </summary>
    Private WithEvents btOK As New Button With {.Name = "btOK", .Text = "&OK", .Left = 348, .Top = 108, .Width = 80, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New()
        Size = New Size(440, 142)
        lblTitle.Font = New Font(Font.FontFamily, 12, FontStyle.Bold)
        Controls.AddRange(New Control() {lblTitle, New Label With {.Text = "Version", .Left = 12, .Top = 47, .Width = 55}, txtVersion, _
                                         New Label With {.Text = "Pfad", .Left = 12, .Top = 75, .Width = 55}, txtPath, btOK})
    End Sub

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        MyBase.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo)
        ' The event sink must also implement IPACTwareWindow and srcobj IPACTwareInfomation,
        ' otherwise CType throws. The base result is ignored and True is always returned.
        m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
        lblTitle.Text = CType(srcobj, PWID.IPACTwareInfomation).Name
        txtVersion.Text = srcobj.version
        ' Location of the assembly that defines srcobj's runtime type, so a descriptor from a part
        ' shows that part's file.
        txtPath.Text = srcobj.GetType().Assembly.Location
        ' Reads lblTitle, so it must follow the name assignment.
        m_PWWindow.Caption = lblTitle.Text & " Info"
        Return True
    End Function

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOK.Click
        m_PWWindow.Unload()
    End Sub

End Class
