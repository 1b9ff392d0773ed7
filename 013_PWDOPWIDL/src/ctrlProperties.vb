' Shows a properties panel for one project node and lets the user edit its description. Initialise
' binds the host's event sink and the source node, registers this control with the node's window
' list, and fills the text boxes from the node and its catalogue entry. Edits to the description
' set the node's change flag. Unload writes the description back to the node's comment, notifies
' the host, unregisters the window and clears all references. Option Strict Off is what allows the
' implicit interface-to-class casts and the late-bound AboutBox call below.
Option Strict Off
Option Explicit On 

Public Class ctrlProperties
    Inherits PWUtil3.ctrlPWBase

    ''' <summary>
    ''' m_PWWindow and m_PWEvent both hold the same eventsink object, and m_Source and m_SourceInt
    ''' both hold srcobj, each seen through a different type.
    ''' </summary>
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    Private m_Source As PWID.IPACTwareProjectNode
    Private m_SourceInt As clsProjectNode
    Private m_Language As PWUtil3.clsControlLanguageHelper
    ''' <summary>
    ''' True while Initialise fills the text boxes, so that setting txtDesc.Text does not mark the
    ''' node as changed.
    ''' </summary>
    Private m_ChangeBlocked As Boolean

    Private Sub SetChangeflag()
        If m_ChangeBlocked Then Return
        m_SourceInt.SetChangeFlag(True)
    End Sub

    ''' <summary>
    ''' Uses m_PWWindow, so it only works once Initialise has assigned it. The window caption is
    ''' looked up using this control's runtime type name as the key.
    ''' </summary>
    Private Sub SetLanguage()
        Dim strKey As String

        strKey = TypeName(Me)
        m_Language.Update()

        m_PWWindow.Caption = MainLanguage.GetString(strKey, strKey, "Eigenschaften") ' Title wird erst nach dem Initialisieren bereit stehen
    End Sub

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        ' The helper is created after InitializeComponent so that the controls it updates already
        ' exist.
        m_Language = New PWUtil3.clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim bSuccess As Boolean
        Dim dtm As PWID.IPACTwareCatalogueNode

        Try

            TraceIn()


            'Variablen setzen
            m_PWEvent = eventsink
            m_PWWindow = eventsink
            m_Source = srcobj
            ' If srcobj is not a clsProjectNode, the cast throws; the Catch then shows the error
            ' and the method returns False.
            m_SourceInt = srcobj
            ' The window id used here is the same key that Unload passes to RemoveWindow.
            m_SourceInt.AddWindow(m_PWWindow.id, Me)

            m_ChangeBlocked = True
            txtCreationDate.Text = m_Source.CreationDate.ToString
            txtChangeDate.Text = m_Source.ChangeDate.ToString

            With txtDesc
                .Text = m_Source.Comment

                ' This relies on the order of the role enum: every role at or below ID_USER_OPERATOR gets
                ' a read-only comment.
                If PWBO.UserRole <= PWID.PACTwareEnumUserRole.ID_USER_OPERATOR Then
                    'Usergruppe Viewer und Sales dürfen die Beschreibung nicht editieren
                    .ReadOnly = True
                    .BackColor = Me.BackColor
                End If
            End With

            With m_Source
                dtm = .CatalogueObject

                txtDtm.Text = dtm.Name
                txtVendor.Text = dtm.Vendor
                txtDescription.Text = dtm.Description
                ' This requires the catalogue object to actually be a clsCatalogueNode.
                txtComponent.Text = CType(dtm, clsCatalogueNode).Classname

                m_ChangeBlocked = False

            End With

            SetLanguage()
            bSuccess = True
            TraceOut(Nothing)

        Catch ex As Exception
            ShowExeption(ex)
        End Try

        ' Clears the block again after the Catch, so an exception thrown partway through never
        ' leaves edits ignored.
        m_ChangeBlocked = False

        Return bSuccess
    End Function

    Public Overrides Function IPACTwareControl_Unload() As Boolean
        Dim bSuccess As Boolean

        Try
            TraceIn()
            ' The comment is saved on every unload, whether or not the text was edited or the box
            ' was read-only.
            m_SourceInt.Comment = txtDesc.Text
            ' The host is notified first; the window is unregistered and the references are
            ' dropped only after that.
            m_PWEvent.OnUnload()

            m_SourceInt.RemoveWindow(m_PWWindow.id)

            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing
            m_SourceInt = Nothing

            bSuccess = True
            TraceOut(Nothing)

        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bSuccess
    End Function

    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()
                MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing)

            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    Private Sub ctrlProperties_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btClose.Click

        Try
            TraceIn()
            m_PWWindow.Unload()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Sub

    Private Sub btInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btInfo.Click

        Dim Dtm As Object

        Try
            TraceIn()

            ' Dtm is typed as Object, so the AboutBox call is resolved at run time. Any failure
            ' inside it shows message 1202 instead of an exception.
            Dtm = CType(m_Source, clsProjectNode).Dtm
            Try
                Dtm.AboutBox()
            Catch
                ShowMessage(1202, PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, 0, "")
            End Try


            TraceOut(Nothing)

        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Every text change, including the user's edits after Initialise, sets the node's change flag
    ''' unless the block is active.
    ''' </summary>
    Private Sub txtDesc_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDesc.TextChanged
        SetChangeflag()
    End Sub
End Class
