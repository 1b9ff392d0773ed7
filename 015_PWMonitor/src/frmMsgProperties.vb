' A dialog showing the monitor's currently selected grid entry (source, destination, formatted
' timestamp, localized message class and text) with Next/Prev buttons to step through entries. The
' constructor loads the localized texts through SetLanguage before OnLoad collapses the panel and
' fills the fields. Only OnLoad and the monitor's SelectionChanged handler call Fillform; the
' navigation handler itself never refills the fields. While the panel is expanded, the text of
' CtrlRegExEditor1 goes to the monitor both when moving and when deciding whether Next/Prev are
' enabled.
Imports PWMonitor.modGlobalConsts

Friend Class frmMsgProperties
    Inherits System.Windows.Forms.Form
    Private WithEvents m_Monitor As ctrlMonitor
    Private m_Language As PWUtil3.clsControlLanguageHelper

    ''' <summary>
    ''' Starts True so that SetExpanded(False) in OnLoad really takes the collapse branch; starting
    ''' False would leave the designer's layout and button caption untouched.
    ''' </summary>
    Dim m_Expanded As Boolean = True

    'Texte
    Private m_MsgUnknown As String
    Private m_MsgDebug As String
    Private m_MsgTrace As String
    Private m_MsgError As String
    Private m_MsgFDTCall As String
    Private m_MsgCom As String

    Private m_Expand As String
    Private m_Collapse As String

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' SetLanguage must run here, before OnLoad, because SetExpanded reads the Expand/Collapse
    ''' captions it loads.
    ''' </summary>
    Public Sub New(ByVal Monitor As ctrlMonitor, ByVal mlanguage As PWUtil3.clsLanguage)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Font = New System.Drawing.Font(System.Windows.Forms.SystemInformation.MenuFont, System.Drawing.FontStyle.Regular)
        m_Monitor = Monitor
        m_Language = New PWUtil3.clsControlLanguageHelper(mlanguage, Me, Nothing)

        'Add any initialization after the InitializeComponent() call
        SetLanguage()
    End Sub

#End Region

    Private Sub SetLanguage()
        Dim thisFormname As String = TypeName(Me)

        ' ... und alle Steuerelemente aus dem Sprachkatalog übersetzen
        m_Language.Update()

        'Texte typabhängig
        m_MsgUnknown = m_Language.GetString("MsgUnknown", "Unbekannt")
        m_MsgDebug = m_Language.GetString("MsgDebug", "Debug")
        m_MsgTrace = m_Language.GetString("MsgTrace", "Trace")
        m_MsgError = m_Language.GetString("MsgError", "Fehler")
        m_MsgFDTCall = m_Language.GetString("MsgFDTCall", "FDT-Aufruf")
        m_MsgCom = m_Language.GetString("MsgCom", "Komm-Ausgabe")

        ' Captions for btExpand, swapped by SetExpanded on each state change.
        m_Expand = m_Language.GetString("Expand", "Erweitern")
        m_Collapse = m_Language.GetString("Collapse", "Reduzieren")
    End Sub

    Private Sub Fillform()
        Dim Source As String
        Dim GridIndex As Integer
        Dim Msgclass As MESSAGE_CLASS
        Dim MsgText As String = ""
        Dim MsgID As String = ""
        Dim Text As String
        Dim Dest As String = ""
        Dim Src As String = ""
        Dim TimeStamp As Date

        ' The entry's values come back through the locals passed in; when nothing is selected,
        ' every field is blanked instead.
        If m_Monitor.GetSelectedGridEntry(GridIndex, Src, Dest, TimeStamp, Msgclass, MsgText) Then

            txtSource.Text = Src
            txtDestination.Text = Dest

            txtTimeStamp.Text = Format(TimeStamp, m_Monitor.GetTimeStampFormat)

            ' Any message class not listed here shows the localized "unknown" text.
            Select Case Msgclass
                Case MESSAGE_CLASS.MSG_DEBUG
                    Text = m_MsgDebug
                Case MESSAGE_CLASS.MSG_TRACE
                    Text = m_MsgTrace
                Case MESSAGE_CLASS.MSG_ERROR
                    Text = m_MsgError
                Case MESSAGE_CLASS.MSG_FDTCALL
                    Text = m_MsgFDTCall
                Case MESSAGE_CLASS.MSG_COM
                    Text = m_MsgCom
                Case Else
                    Text = m_MsgUnknown
            End Select
            txtMsgClass.Text = Text

            txtMsgText.Text = MsgText
        Else
            txtSource.Text = ""
            txtDestination.Text = ""
            txtTimeStamp.Text = ""
            txtMsgClass.Text = ""
            txtMsgText.Text = ""
        End If

        ' When collapsed, the filter stays an empty string, and the button state is refreshed even
        ' if no entry was selected.
        If m_Expanded Then
            MsgID = CtrlRegExEditor1.Text
        End If

        btNext.Enabled = m_Monitor.HasNextGridEntry(MsgID)
        btPrev.Enabled = m_Monitor.HasPreviousGridEntry(MsgID)
    End Sub

    ''' <summary>
    ''' Acts only on a real state change, so repeated calls never resize twice; e.g. a 300-pixel
    ''' form with a 120-pixel panel collapses to 180 and expands back to 300.
    ''' </summary>
    Private Sub SetExpanded(ByVal Expanded As Boolean)
        If Expanded And Not m_Expanded Then
            pnlExpand.Visible = True
            Height = Me.Height + pnlExpand.Height
            btExpand.Text = m_Collapse
            btExpand.ImageIndex = 1
            m_Expanded = True
        ElseIf Not Expanded And m_Expanded Then
            pnlExpand.Visible = False
            Height = Me.Height - pnlExpand.Height
            btExpand.Text = m_Expand
            btExpand.ImageIndex = 0
            m_Expanded = False
        End If
    End Sub

    Private Sub btClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' One handler serves both buttons, told apart by the sender; monitor errors are shown rather
    ''' than propagated.
    ''' </summary>
    Private Sub btPrev_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btPrev.Click, btNext.Click
        Try
            Dim Msgtext As String = ""
            If m_Expanded Then
                Msgtext = CtrlRegExEditor1.Text
            End If
            If eventSender Is btNext Then
                m_Monitor.GotoNextGridEntry(Msgtext)
            Else
                m_Monitor.GotoPreviousGridEntry(Msgtext)
            End If
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub btExtend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExpand.Click
        SetExpanded(Not m_Expanded)
    End Sub


    ''' <summary>
    ''' Collapsing before Fillform means the first button check uses an empty filter; MyBase.OnLoad
    ''' runs afterwards even when an exception was caught.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            TraceIn()
            SetExpanded(False)
            Fillform()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Both event arguments are ignored; the form always rereads the current selection.
    ''' </summary>
    Private Sub m_Monitor_SelectionChanged(ByVal newRowIndex As Integer, ByVal manyRowsSelected As Boolean) Handles m_Monitor.SelectionChanged
        Fillform()
    End Sub

End Class
