' Shows a progress window with a status label, a blinking LED indicator and a Cancel button for a
' clsProgressAction. IPACTwareControl_Initialise stores the sink and source, then passes this
' control to the source through OnProgressControlInitialised, which gives the source a reference
' it can use to call OnProgress. Cancel only sets m_Cancel, and the request reaches the running
' work through OnProgress's return value. The window title is taken from the source's WindowTitle.
Option Strict On
Option Explicit On 

Imports PWUtil3
Imports PWID
Public Class ctrlProgress
    Inherits PWUtil3.ctrlPWBase

    Dim m_PWWindow As IPACTwareWindow
    Dim m_PWEvent As IPACTwareControlEvents
    Dim m_Source As clsProgressAction
    Dim m_Language As PWUtil3.clsControlLanguageHelper
    ''' <summary>
    ''' Set by the Cancel button and never cleared in this class, so every OnProgress call after a
    ''' cancel returns False.
    ''' </summary>
    Dim m_Cancel As Boolean = False
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Language
        m_Language = New PWUtil3.clsControlLanguageHelper(MainLanguage, Me, Nothing)
    End Sub

    Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean
        With Me.lblState
            .Text = state
            .Refresh()
        End With

        ctrlLedIndicator.Toggle()
        ' Processes pending window messages so the label and LED repaint and a Cancel click can be
        ' handled while the caller's work runs on the UI thread; without it m_Cancel could not
        ' change between calls.
        System.Windows.Forms.Application.DoEvents()

        Return Not m_Cancel
    End Function

#Region "Overrides"
    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            IPACTwareControl_Language = MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()
                ' Skips the update once the control is disposed, because SetLanguage touches the
                ' window caption and child controls.
                If IsDisposed = False Then
                    MainLanguage.SetLanguageLcid(Value, False)

                    SetLanguage()
                End If
                TraceOut(Nothing)
            Catch ex As System.Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        m_PWEvent = eventsink
        m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
        m_Source = CType(srcobj, clsProgressAction)
        ' The source gets this control before the caption is set, so the source's WindowTitle is
        ' read only after the source has seen the control.
        m_Source.OnProgressControlInitialised(Me)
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
        ' The caption comes from the source object rather than the language tables, so it changes
        ' only if the source's WindowTitle does.
        m_PWWindow.Caption = CStr(m_Source.WindowTitle)
    End Sub
#End Region

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        m_Cancel = True
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            TraceIn()
            SetLanguage()
            ' Makes Escape on the hosting form click btCancel, which sets the same cancel flag.
            Me.ParentForm.CancelButton = Me.btCancel
            TraceOut(Nothing)
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
        MyBase.OnLoad(e)
    End Sub

    Private Sub timIndicator_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timIndicator.Tick
        ' Each timer tick flips the LED as well, independently of OnProgress calls.
        ctrlLedIndicator.Toggle()
    End Sub
End Class
