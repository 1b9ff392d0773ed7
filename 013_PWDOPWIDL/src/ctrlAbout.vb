' Shows an information panel for one catalogue entry and lets the user open that entry's own about
' box. Initialise receives the host's event sink, uses it both as window and as event interface,
' and copies name, vendor, description, class name and icon from the descriptor into the controls.
' OK asks the window to unload, while Unload notifies the sink and drops the stored references.
' The Info button creates an object from the entry's class name, passes it a type name and
' language, then calls its AboutBox.
Imports PWID.PACTwareEnumUserinterfaceType
Imports PWID.PACTwareEnumDialogResult
Imports PWID.PACTwareEnumMessageTypes
Imports PWID
Imports PWUtil3
Imports PACTwareDTM

Public Class ctrlAbout

    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents
    Private m_Source As clsCatalogueNode
    Private m_Language As clsControlLanguageHelper

    Private Sub SetLanguage()
        Dim LanguageString As String
        LanguageString = TypeName(Me)
        m_Language.Update()
    End Sub

    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim myClsCatalogueNode As PWID.IPACTwareCatalogueNode
        Try
            TraceIn()
            m_PWEvent = eventsink
            ' The same sink object is cast to the window interface; if it does not implement it,
            ' the catch shows the error and the function returns False.
            m_PWWindow = eventsink
            m_Source = srcobj
            myClsCatalogueNode = m_Source

            m_PWWindow.Caption = myClsCatalogueNode.Name & " Info"
            txtDtm.Text = myClsCatalogueNode.Name
            txtVendor.Text = myClsCatalogueNode.Vendor
            txtDescription.Text = myClsCatalogueNode.Description
            txtComponent.Text = m_Source.Classname
            ' The icon is optional; without one the picture box keeps its current image.
            If Not (myClsCatalogueNode.Icon Is Nothing) Then picDtm.Image = myClsCatalogueNode.Icon.ToBitmap()
            SetLanguage()

            IPACTwareControl_Initialise = True

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Function

    Public Overrides Function IPACTwareControl_Unload() As Boolean
        Try
            TraceIn()
            ' The sink is notified before the references are cleared, because it cannot be reached
            ' afterwards.
            m_PWEvent.OnUnload()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing

            IPACTwareControl_Unload = True
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    Private Sub ctrlAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Enter and Escape both act as OK, so either key closes the panel.
        Me.ParentForm.AcceptButton = btOk
        Me.ParentForm.CancelButton = btOk
    End Sub

    Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOk.Click
        Try
            TraceIn()
            m_PWWindow.Unload()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub btInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btInfo.Click
        Dim node As clsCatalogueNode
        node = m_Source
        Dim classs As String

        On Error GoTo ERRORHANDLER
        ' Objekt ertsellen
        classs = node.Classname
        Dim dtminstance As Object
        dtminstance = CreateObject(classs, "")
        ' If the created object does not implement PACTwareConfigDTM, the setup lines fail
        ' silently and AboutBox is still tried.
        On Error Resume Next
        'Anwendungskennung übermitteln und DTM starten
        Dim newConfig As PACTwareConfigDTM
        newConfig = dtminstance
        newConfig.typename = node.Nicname
        ' Only the low byte of the LCID is kept, e.g. &H0407 And &HFF gives &H07.
        newConfig.Language = MainLanguage.SelectedLCID And &HFF&
        On Error GoTo ERRORHANDLER
        dtminstance.AboutBox()

        Exit Sub


' A failure while creating the object or calling AboutBox ends here and shows message 1202 as
' critical.
ERRORHANDLER:
        ShowMessage(1202, (PACTwareEnumMessageTypes.ID_MSG_CRITICAL), 0, "")

    End Sub

End Class
