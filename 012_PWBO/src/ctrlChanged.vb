' Shows a three-button prompt that stores the user's choice in the AskChangedState property of a
' clsPWBO and then closes its own window. The host must call IPACTwareControl_Initialise first.
' That call stores the event sink, which also serves as the window, and the source object.
' SetLanguage, the button handlers and OnLoad all read those fields, so they depend on that call
' having happened. IPACTwareControl_Unload notifies the sink and then drops all three references.
Option Strict Off
Option Explicit On
Imports PWUtil3
Imports PWID
Public Class ctrlChanged
    Inherits PWUtil3.ctrlPWBase

    ''' <summary>
    ''' Same object as m_PWEvent, cast to the window interface; used to set the caption and to close
    ''' the window.
    ''' </summary>
    Dim m_PWWindow As IPACTwareWindow
    Dim m_PWEvent As IPACTwareControlEvents
    Dim m_Source As clsPWBO
    Dim m_Language As PWUtil3.clsControlLanguageHelper
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Language
        m_Language = New PWUtil3.clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

#Region "Overrides"
    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            IPACTwareControl_Language = MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()
                MainLanguage.SetLanguageLcid(Value, False)

                SetLanguage()

                TraceOut(Nothing)
            Catch ex As System.Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        m_PWEvent = eventsink
        m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
        m_Source = CType(srcobj, clsPWBO)
        SetLanguage()
        Return True
    End Function

    Overrides Function IPACTwareControl_Unload() As Boolean
        m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Source = Nothing
        Return True
    End Function

    Private Sub SetLanguage()
        Dim sControl As String
        sControl = TypeName(Me)
        m_Language.Update()
        ' The control's type name is passed as both lookup arguments, and the literal text is the
        ' caption used when no translation is found.
        m_PWWindow.Caption = MainLanguage.GetString(sControl, sControl, "PACTware Daten geändert")
    End Sub
#End Region

    Private Sub btYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btYes.Click
        ' Yes stores 2, Cancel stores 0, and the No button stores 2 or 1 depending on a follow-up
        ' question.
        m_Source.AskChangedState = 2
        m_PWWindow.Unload()
    End Sub

    Private Sub btNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btNo.Click
        ' After No, a yes/no message (209) is shown: answering No there gives state 2, the same as
        ' the Yes button, and any other answer gives 1.
        If ShowMessage(209, PACTwareEnumMessageTypes.ID_MSG_YESNO, 0, "") = PACTwareEnumMessageReturn.ID_MSGRC_NO Then
            m_Source.AskChangedState = 2
        Else
            m_Source.AskChangedState = 1
        End If
        m_PWWindow.Unload()
    End Sub

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        m_Source.AskChangedState = 0
        m_PWWindow.Unload()
    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        Help.ShowHelp(Me, PACTware.Path & MainLanguage.Helpfile, "PWHandbuch4.htm#pgfId=48015")
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            TraceIn()
            SetLanguage()
            ' Makes the Escape key on the hosting form click btCancel, so closing by keyboard also
            ' records state 0.
            Me.ParentForm.CancelButton = btCancel
            TraceOut(Nothing)
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
        ' Called outside the Try, so base load handling still runs when the language or caption
        ' setup throws.
        MyBase.OnLoad(e)
    End Sub
End Class
