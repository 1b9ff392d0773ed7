''' <summary>
''' Shows the error descriptors held by PWBOError in a list view, highest index first, and offers
''' buttons to acknowledge, clear and save them. IPACTwareControl_Initialise ties the control to its
''' host window and add-in, acknowledges pending errors, registers the control as an error-handler
''' event sink, fills the list and sets the captions. Error-handler events are posted with
''' BeginInvoke to Acknowledge or Add, which reset or light the acknowledge button; Acknowledge also
''' rebuilds the list. DoDispose detaches the sink and clears the add-in's monitor window id.
''' </summary>
Public Class ctrlErrorMonitor
    Inherits PWUtil3.ctrlPWBase
    Implements PWID.IPACTwareErrorhandlerEvents

    Private Const CBUTTONSEPWIDTH As Integer = 8

    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    ''' <summary>
    ''' Add-in passed to IPACTwareControl_Initialise; it supplies MainLanguage and receives this
    ''' window's id in MonitorWndId.
    ''' </summary>
    Private m_Source As clsAddin

    Public Delegate Sub AcknowledgeDelegate()
    Public Delegate Sub AddDelegate()
    Private m_AcknowledgeDelegate As AcknowledgeDelegate
    Private m_AddDelegate As AddDelegate
    ''' <summary>
    ''' Localized word appended to the error count in lblError; set by SetLanguage, so Add must not
    ''' run before it.
    ''' </summary>
    Private m_ErrorStr As String

    ''' <summary>
    ''' Loop index shared by DoRefresh and FillListview: FillListview reads its current value as the
    ''' row number.
    ''' </summary>
    Private m_Counter As Integer

    'Language Support
    Private m_Language As PWUtil3.clsControlLanguageHelper

    ''' <summary>
    ''' The m_PWEvent check makes this run once; a later call from Unload or disposal does nothing.
    ''' The host is told OnUnload before the references are dropped.
    ''' </summary>
    Private Sub DoDispose()
        If m_PWEvent IsNot Nothing Then
            m_PWEvent.OnUnload()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source.MonitorWndId = ""
            m_Source = Nothing
            PWBOError.RemoveEventSink(Me)
        End If
    End Sub

    Private Sub SetLanguage()
        Dim MethodName As String = TypeName(Me)

        m_Language.Update()
        ' Name is the lookup section; the German text is used when no translation exists.
        m_ErrorStr = m_Source.MainLanguage.GetString(Name, "Error", "Gerätefehler")

        m_PWWindow.Caption = m_Source.MainLanguage.GetString(Name, Name, "Fehler-Monitor")
    End Sub

    ''' <summary>
    ''' Runs on the control's thread through m_AcknowledgeDelegate for both OnAcknowledge and
    ''' OnClear, then rebuilds the list from PWBOError.
    ''' </summary>
    Private Sub Acknowledge()
        With btAcknowledge
            .Enabled = False
            .BackColor = System.Drawing.SystemColors.Control
        End With

        lblError.Text = ""
        DoRefresh()
    End Sub

    Private Sub Add()
        With btAcknowledge
            .Enabled = True
            .BackColor = System.Drawing.ColorTranslator.FromOle(RGB(255, 0, 0))
        End With
        ' Str puts a leading space before a positive number and Trim removes it, so a count of 3
        ' shows "3 " followed by m_ErrorStr. The list itself is not refreshed here.
        lblError.Text = Trim(Str(PWBOError.ErrorCount)) & " " & m_ErrorStr
    End Sub

    ''' <summary>
    ''' Walks from ErrorCount down to 1, so with 3 errors the rows read 0003, 0002, 0001; a count of
    ''' zero leaves the list empty.
    ''' </summary>
    Private Sub DoRefresh()
        Dim MethodName As String = TypeName(Me)
        Dim txt As PWID.IPACTwareErrorDescriptor

        lsvData.Items.Clear()
        m_Counter = PWBOError.ErrorCount
        While m_Counter > 0
            txt = PWBOError.ErrorItem(m_Counter)
            FillListview(txt)
            m_Counter -= 1
        End While

    End Sub

    Private Sub FillListview(ByVal ErrDesc As PWID.IPACTwareErrorDescriptor)
        Dim txt2 As String
        Dim item4 As ListViewItem
        Dim infoItem As PWID.IPACTwareInfomation

        ' Row number comes from m_Counter, e.g. 7 becomes "0007", so this is only meaningful
        ' inside the DoRefresh loop.
        txt2 = Format(m_Counter, "0000")
        item4 = lsvData.Items.Add(txt2)

        item4.SubItems.Add(ErrDesc.TimeStamp)

        Try
            infoItem = ErrDesc.Source
            txt2 = infoItem.Name
        Catch ex As Exception
            txt2 = TypeName(ErrDesc.Source)
        End Try
        item4.SubItems.Add(txt2)

        ' The list draws no line breaks, so the row shows the text on one line; the Tag keeps
        ' it whole for the properties window and the saved file.
        item4.SubItems.Add(Replace(Replace(ErrDesc.Description, vbCrLf, " "), vbLf, " ")).Tag = ErrDesc.Description
    End Sub

#Region "IPACTwareControl"

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            'Interface GUID
            Return "{FA269863-DD14-42b5-BE1D-2EE1B9D00742}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon
        Get
            'Icon
            Return New System.Drawing.Icon(MyClass.GetType(), "ERRORMONITOR.ICO")
        End Get
    End Property

    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        'Initialisize Addin and save Event pointer

        m_PWEvent = eventsink
        ' The event sink is also expected to be the host window, which provides the id and
        ' caption.
        m_PWWindow = CType(m_PWEvent, PWID.IPACTwareWindow)
        m_Source = CType(srcobj, clsAddin)
        m_Language = New PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)

        ' Lets the add-in know the open monitor window; DoDispose clears it again.
        m_Source.MonitorWndId = m_PWWindow.id
        'Acknowledge all Errors
        PWBOError.Acknowledge()
        'do own EventSink
        PWBOError.AddEventSink(Me)

        DoRefresh()

        SetLanguage()
        Return True
    End Function

    Public Overrides Function IPACTwareControl_Unload() As Boolean
        If Not IsDisposed Then
            DoDispose()
        End If
        Return True
    End Function

    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return m_Source.MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            ' Changes the add-in-wide language, then reloads captions; the text already in
            ' lblError keeps its old word until the next Add.
            Try
                TraceIn()
                m_Source.MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing)
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property
#End Region


#Region "IPACTwareErrorhandlerEvents"
    Public Sub OnAcknowledge() Implements PWID.IPACTwareErrorhandlerEvents.OnAcknowledge
        Try
            TraceIn()
            ' BeginInvoke returns at once; the UI change happens later on the control's thread.
            BeginInvoke(m_AcknowledgeDelegate)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The id is not used; Add reads the current count from PWBOError.
    ''' </summary>
    Public Sub OnAdd(ByVal id As String) Implements PWID.IPACTwareErrorhandlerEvents.OnAdd
        Try
            TraceIn()
            BeginInvoke(m_AddDelegate)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnClear() Implements PWID.IPACTwareErrorhandlerEvents.OnClear
        Try
            TraceIn()
            BeginInvoke(m_AcknowledgeDelegate)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        'Delegate
        m_AcknowledgeDelegate = New AcknowledgeDelegate(AddressOf Acknowledge)
        ' Both delegates are built once here so the event handlers can post them with BeginInvoke.
        m_AddDelegate = New AddDelegate(AddressOf Add)

        'Button Bar Configuration
        ButtonBar.SetMinWidth(Me.lblError, 150)
        ButtonBar.SetMaxWidth(Me.lblError, 0)
    End Sub

    Private Sub lsvData_doubleclick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lsvData.DoubleClick
        ' The dialog receives the list view itself, including the full descriptions kept in the
        ' Tags.
        Dim objfrm As New frmErrorProperties(lsvData, m_Source.MainLanguage)
        objfrm.ShowDialog()
        objfrm.Dispose()
        objfrm = Nothing
    End Sub

    Private Sub btAcknowledge_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btAcknowledge.Click
        Try
            TraceIn()
            ' The list is rebuilt directly here rather than waiting for an OnAcknowledge event.
            PWBOError.Acknowledge()
            DoRefresh()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub btClear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btClear.Click
        Try
            TraceIn()
            PWBOError.Clear()
            DoRefresh()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each row as "number timestamp source", then the full description with every line
    ''' indented four spaces: "A" &amp; vbCrLf &amp; "B" becomes "    A" and "    B".
    ''' </summary>
    Private Sub btSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btSave.Click
        Dim hfile As Short
        Dim filename As String
        Dim i As Integer
        Dim LItem As ListViewItem
        Dim tStr As String

        With comdlgSave
            .OverwritePrompt = True
            If .ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            filename = .FileName
        End With

        ' Any failure jumps to ERROR_RUN so the opened file handle is still closed.
        On Error GoTo ERROR_RUN ' SAVE & USE CLOSE FILE
        hfile = FreeFile()
        FileOpen(hfile, filename, OpenMode.Output)

        For i = 0 To lsvData.Items.Count - 1
            LItem = lsvData.Items(i)
            PrintLine(hfile, LItem.Text & " " & LItem.SubItems(1).Text & " " & LItem.SubItems(2).Text)
            tStr = LItem.SubItems(3).Tag
            PrintLine(hfile, "    " & Replace(tStr, vbCrLf, vbCrLf & "    "))
        Next i

        FileClose(hfile)
        Exit Sub

ERROR_RUN: 'CLOSE FILE
        ' The exception is captured first because On Error Resume Next resets Err.
        Dim saveEx As Exception = Err.GetException()
        ' Keeps a failing FileClose from hiding the original error shown below.
        On Error Resume Next
        FileClose(hfile)
        ShowExeption(saveEx)
    End Sub
  

End Class
