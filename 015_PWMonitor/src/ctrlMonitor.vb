' A monitor control that lists log entries from a shared log object in a grid and can switch
' between two modes. In recording mode (the default) new entries arrive through OnAdd, pass
' through IsFilteredLog and IsFilteredGridEntry using the Rec* settings, and are appended by
' AddLog and AddGridEntry; LimitLogLen then drops the lowest-numbered rows beyond the maximum. In
' display mode live events are ignored; rows come from a CSV file loaded by btOpen_Click, and
' ApplyFilter hides rows that fail the Disp* settings. Events from other threads are passed to the
' UI thread with BeginInvoke; the constructor must run before IPACTwareControl_Initialise, which
' sets m_Source, language and settings and then replays the existing log.
Option Explicit On

Imports C1.Win.C1FlexGrid
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Implements IComparer so that flxComm_BeforeSort can sort rows by timestamp and then by entry
''' number through Compare.
''' </summary>
Public Class ctrlMonitor
    Implements PWID.IPACTwareLogEvents
    Implements IComparer

#Region " class-specific stuff "

    'Kopfbereich: EntryNr bis inkl. TimeStamp
    Private Const CROWSYNTAXLEN As Integer = 6
    'Trennzeichen zwischen Kopfbereich und Meldungstext
    Private Const CCSVDELIMITER As String = ","
    ''' <summary>
    ''' Commas inside field text are replaced with this on save, so that btOpen_Click can split each
    ''' line at every comma; such text reloads with periods instead of commas.
    ''' </summary>
    Private Const CDELIMREPLACER As String = "."
    ''' <summary>
    ''' The same fixed format is used for writing in btSave_Click and for parsing in btOpen_Click,
    ''' so the two must stay equal or loaded timestamps fall back to an empty date.
    ''' </summary>
    Private Const CCSVTIMESTAMPFORMAT As String = "dd-MM-yyyy HH:mm:ss.fff"

    ''' <summary>
    ''' These names are both grid column keys and the CSV header tokens; btOpen_Click maps file
    ''' columns by matching header text against them, so a header with other names loads without
    ''' those fields.
    ''' </summary>
    Private Const CCOLENTRYNUMBER As String = "EntryNr"
    Private Const CCOLSOURCE As String = "Source"
    Private Const CCOLDESTINATION As String = "Destination"
    Private Const CCOLTIMESTAMP As String = "TimeStamp"
    Private Const CCOLMSGCLASS As String = "MsgClass"
    Private Const CCOLMSGTEXT As String = "MsgText"

    ''' <summary>
    ''' Pixel floor enforced in flxComm__AfterResizeColumn so that no column can be dragged to zero
    ''' width.
    ''' </summary>
    Private Const COL_MINWIDTH As Integer = 50

    ''' <summary>
    ''' Taken from the event sink in Initialise; used for the caption and released in Unload.
    ''' </summary>
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    ''' <summary>
    ''' Owner of MainLanguage and MonitorWndId; any code path that reads it, including SetLanguage
    ''' and the settings dialog, needs Initialise to have run first.
    ''' </summary>
    Private m_Source As clsAddin

    ''' <summary>
    ''' Localised labels for each message class; SetLanguage fills them and AddGridEntry writes them
    ''' into the class column of new rows.
    ''' </summary>
    Private m_MsgUnknown As String
    Private m_MsgDebug As String
    Private m_MsgTrace As String
    Private m_MsgError As String
    Private m_MsgFDTCall As String
    Private m_MsgCom As String

    ''' <summary>
    ''' Rec* filters decide which live entries are kept while recording; Disp* filters decide which
    ''' rows stay visible in display mode. An empty pattern turns that check off.
    ''' </summary>
    Private m_RecFilterRegExSource As String
    Private m_RecFilterRegExDest As String
    Private m_DispFilterRegExSource As String
    Private m_DispFilterRegExDest As String
    Private m_RecMsgDebug As Boolean
    Private m_RecMsgTrace As Boolean
    Private m_RecMsgError As Boolean
    Private m_RecMsgFDTCall As Boolean
    Private m_RecMsgCom As Boolean
    Private m_DispMsgDebug As Boolean
    Private m_DispMsgTrace As Boolean
    Private m_DispMsgError As Boolean
    Private m_DispMsgFDTCall As Boolean
    Private m_DispMsgCom As Boolean
    Private m_RecFilterRegExMsgText As String
    Private m_DispFilterRegExMsgText As String
    ''' <summary>
    ''' The timestamp window is checked only in display mode; the bounds have whole-second
    ''' precision.
    ''' </summary>
    Private m_DispFilterTimeStamp As Boolean
    Private m_DispFilterStartDateTime As Date
    Private m_DispFilterEndDateTime As Date
    ''' <summary>
    ''' Upper limit on the row count while recording, read from settings with 10000 as default.
    ''' </summary>
    Private m_RecMaxLogLen As Long

    ''' <summary>
    ''' False means recording mode, True means display mode; it selects the filter set and whether
    ''' rows are trimmed or hidden.
    ''' </summary>
    Private m_DisplayMode As Boolean = False

    ''' <summary>
    ''' Current indentation level for message text, raised by text starting with "+" and lowered by
    ''' text starting with "-".
    ''' </summary>
    Private m_StackDepth As Long
    ''' <summary>
    ''' Rows added minus rows removed; LimitLogLen compares it with m_RecMaxLogLen instead of
    ''' counting grid rows.
    ''' </summary>
    Private m_LogLen As Long
    ''' <summary>
    ''' Changed with Interlocked in OnAdd and the reset routines because OnAdd can run on a thread
    ''' other than the UI thread.
    ''' </summary>
    Private m_nFiltered As Long         'Anzahl gefilterter Einträge (versteckt)
    Private m_nDeleted As Long          'Anzahl gelöschter Einträge (nach Überlauf)

    ''' <summary>
    ''' Created once in the constructor and passed to BeginInvoke when a log event arrives on
    ''' another thread.
    ''' </summary>
    Private m_AddLogDelegate As AddLogDelegate
    Private m_ClearLogsDelegate As ClearLogsDelegate

    Private m_Language As PWUtil3.clsControlLanguageHelper

    ''' <summary>
    ''' Captured at field initialisation, i.e. on the thread that constructs the control; OnAdd and
    ''' OnClear compare against it to choose a direct call or BeginInvoke.
    ''' </summary>
    Private m_Thread As Thread = Thread.CurrentThread()     'verhindert IPACT-Invokes um Deadlock zu vermeiden

#Region " language-specific methods"

    ''' <summary>
    ''' Needs m_Source and m_Language, so it can only run from Initialise onward. It refreshes the
    ''' class labels, the header row, the column menu texts and the caption, and re-labels the class
    ''' column of each existing row from the enum kept in its user data.
    ''' </summary>
    Private Sub SetLanguage()
        Dim idx As Integer
        Dim sKlass As String = TypeName(Me)
        m_Language.Update()
        m_MsgUnknown = m_Source.MainLanguage.GetString(sKlass, "MsgUnknown", "Unbekannt")
        m_MsgDebug = m_Source.MainLanguage.GetString(sKlass, "MsgDebug", "Debug")
        m_MsgTrace = m_Source.MainLanguage.GetString(sKlass, "MsgTrace", "Trace")
        m_MsgError = m_Source.MainLanguage.GetString(sKlass, "MsgError", "Fehler")
        m_MsgFDTCall = m_Source.MainLanguage.GetString(sKlass, "MsgFDTCall", "FDT-Aufruf")
        m_MsgCom = m_Source.MainLanguage.GetString(sKlass, "MsgCom", "Komm-Ausgabe")

        flxComm.SetData(0, CCOLENTRYNUMBER, m_Source.MainLanguage.GetString(sKlass, "flxCommEntryNr", "Eintrag-Nr."))
        Dim sColName As String = m_Source.MainLanguage.GetString(sKlass, "flxCommSource", "Quelle")
        flxComm.SetData(0, CCOLSOURCE, sColName)
        mnColumnSource.Text = sColName
        sColName = m_Source.MainLanguage.GetString(sKlass, "flxCommDestination", "Ziel")
        flxComm.SetData(0, CCOLDESTINATION, sColName)
        mnColumnDestination.Text = sColName
        sColName = m_Source.MainLanguage.GetString(sKlass, "flxCommTimeStamp", "Zeitstempel")
        flxComm.SetData(0, CCOLTIMESTAMP, sColName)
        mnColumnTimeStamp.Text = sColName
        sColName = m_Source.MainLanguage.GetString(sKlass, "flxCommMsgClass", "Klasse")
        flxComm.SetData(0, CCOLMSGCLASS, sColName)
        mnColumnMsgClass.Text = sColName
        sColName = m_Source.MainLanguage.GetString(sKlass, "flxCommMsgText", "Meldungs-Text")
        flxComm.SetData(0, CCOLMSGTEXT, sColName)
        mnColumnMsgText.Text = sColName

        ' Row 0 is the header, so idx runs from 2 and idx - 1 is the data row; with 3 grid rows
        ' this visits rows 1 and 2.
        For idx = 2 To flxComm.Rows.Count
            Select Case flxComm.GetUserData(idx - 1, CCOLMSGCLASS)
                Case MESSAGE_CLASS.MSG_DEBUG
                    sColName = m_MsgDebug
                Case MESSAGE_CLASS.MSG_TRACE
                    sColName = m_MsgTrace
                Case MESSAGE_CLASS.MSG_ERROR
                    sColName = m_MsgError
                Case MESSAGE_CLASS.MSG_FDTCALL
                    sColName = m_MsgFDTCall
                Case MESSAGE_CLASS.MSG_COM
                    sColName = m_MsgCom
                Case Else
                    sColName = m_MsgUnknown
            End Select
            flxComm.SetData(idx - 1, CCOLMSGCLASS, sColName)
        Next

        ' The class name serves as both section and key for the window caption.
        m_PWWindow.Caption = m_Source.MainLanguage.GetString(sKlass, sKlass, "Trace-Monitor")
    End Sub

#End Region

#Region " persistent settings "

    ''' <summary>
    ''' Reloads every filter setting; it runs in the constructor and again after the settings dialog
    ''' returns OK. Flags are stored as numeric text and read as Val(...) &lt;&gt; 0, so "1" is on
    ''' and "0", empty or non-numeric text is off; trace and error default to on, the rest to off.
    ''' </summary>
    Private Sub GetMonitorSettings()
        m_RecFilterRegExSource = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExSource", "")
        m_RecFilterRegExDest = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExDestination", "")
        m_DispFilterRegExSource = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExSource", "")
        m_DispFilterRegExDest = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExDest", "")
        m_RecMsgDebug = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgDebug", "0")) <> 0)
        m_RecMsgTrace = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgTrace", "1")) <> 0)
        m_RecMsgError = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgError", "1")) <> 0)
        m_RecMsgFDTCall = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgFDTCall", "0")) <> 0)
        m_RecMsgCom = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgCom", "0")) <> 0)
        m_DispMsgDebug = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgDebug", "0")) <> 0)
        m_DispMsgTrace = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgTrace", "1")) <> 0)
        m_DispMsgError = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgError", "1")) <> 0)
        m_DispMsgFDTCall = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgFDTCall", "0")) <> 0)
        m_DispMsgCom = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgCom", "0")) <> 0)
        m_RecFilterRegExMsgText = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExMsgText", "")
        m_DispFilterRegExMsgText = PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExMsgText", "")
        m_DispFilterTimeStamp = (Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispFilterTimeStamp", "0")) <> 0)
        Dim dDate As Date
        Dim dTime As Date
        ' Date and time are stored as separate culture-formatted strings and default to the
        ' current moment. They are joined with seconds only, so 14:05:07.250 becomes 14:05:07 and
        ' the window bounds are whole seconds.
        dDate = DateValue(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartDate", FormatDateTime(DateAndTime.Now, DateFormat.ShortDate)))
        dTime = TimeValue(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartTime", FormatDateTime(DateAndTime.Now, DateFormat.LongTime)))
        m_DispFilterStartDateTime = New Date(dDate.Year, dDate.Month, dDate.Day, dTime.Hour, dTime.Minute, dTime.Second)
        dDate = DateValue(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndDate", FormatDateTime(DateAndTime.Now, DateFormat.ShortDate)))
        dTime = TimeValue(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndTime", FormatDateTime(DateAndTime.Now, DateFormat.LongTime)))
        m_DispFilterEndDateTime = New Date(dDate.Year, dDate.Month, dDate.Day, dTime.Hour, dTime.Minute, dTime.Second)
        ' Val turns non-numeric text into 0, which gives a limit of 0 and makes LimitLogLen remove
        ' each data row while recording.
        m_RecMaxLogLen = CLng(Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMaxLogLen", "10000")))
    End Sub

#End Region

#Region " processing "

    ''' <summary>
    ''' Keeps only the header row and resets indentation and all counters, so the next AddLog starts
    ''' numbering at 1. It is called directly, via BeginInvoke from OnClear, and before a file is
    ''' loaded.
    ''' </summary>
    Private Sub ClearLogs()
        flxComm.SuspendLayout()
        flxComm.Rows.Count = 1
        flxComm.ResumeLayout(False)
        m_StackDepth = 0
        m_LogLen = 0
        Interlocked.Exchange(m_nFiltered, 0)
        m_nDeleted = 0
    End Sub

    ''' <summary>
    ''' Gives the new entry the highest entry number in the grid plus one, or 1 when the grid is
    ''' empty. For rows numbered 5, 7 and 6 the new entry gets 8, even after LimitLogLen has removed
    ''' the lowest ones.
    ''' </summary>
    Private Sub AddLog(ByVal desc As PWID.IPACTwareLogDescriptor, ByVal Source As String, ByVal SourceType As PWID.PACTwareEnumObjectTyp, ByVal Destination As String, _
                        ByVal DestinationType As PWID.PACTwareEnumObjectTyp, ByVal MsgClass As MESSAGE_CLASS, ByVal TimeStamp As Date)
        Dim newEntry As Integer
        If GetEntryNr(False, newEntry) Then
            newEntry += 1
        Else
            newEntry = 1
        End If
        AddGridEntry(newEntry, Source, SourceType, Destination, DestinationType, TimeStamp, MsgClass, desc.Description)
    End Sub

    ''' <summary>
    ''' Writes a row with display text in the cell data and raw values in user data: the entry
    ''' number as integer, the object types for source and destination, and the message class enum.
    ''' GetGridEntry, SetLanguage, ApplyFilter and btSave_Click read those user data back, so they
    ''' must be set here.
    ''' </summary>
    Private Sub AddGridEntry(ByVal EntryNr As Integer, ByVal Source As String, ByVal SourceType As PWID.PACTwareEnumObjectTyp, ByVal Destination As String, _
                        ByVal DestinationType As PWID.PACTwareEnumObjectTyp, ByVal TimeStamp As Date, ByVal MsgClass As MESSAGE_CLASS, ByVal MsgText As String)
        ' A call queued with BeginInvoke can still reach the control after its grid is disposed;
        ' such calls return without changes.
        If flxComm.IsDisposed Then
            Return
        End If
        flxComm.SuspendLayout()
        Dim Row As Row = flxComm.Rows.Add
        m_LogLen += 1
        ' A row appended at the bottom breaks any sorted order, so the sort glyph on the timestamp
        ' header is cleared.
        ResetSortState()

        flxComm.SetData(Row.SafeIndex, CCOLENTRYNUMBER, EntryNr)
        flxComm.SetUserData(Row.SafeIndex, CCOLENTRYNUMBER, EntryNr)
        flxComm.SetData(Row.SafeIndex, CCOLSOURCE, Source)
        flxComm.SetUserData(Row.SafeIndex, CCOLSOURCE, SourceType)
        flxComm.SetData(Row.SafeIndex, CCOLDESTINATION, Destination)
        flxComm.SetUserData(Row.SafeIndex, CCOLDESTINATION, DestinationType)
        flxComm.SetData(Row.SafeIndex, CCOLTIMESTAMP, TimeStamp)
        Dim sMsgClass As String
        ' Debug, error and MSG_FDTCALL rows get named grid styles; trace, MSG_COM and unknown rows
        ' keep the default row style.
        Select Case MsgClass
            Case MESSAGE_CLASS.MSG_DEBUG
                sMsgClass = m_MsgDebug
                Row.Style = flxComm.Styles("MsgDebug")
            Case MESSAGE_CLASS.MSG_TRACE
                sMsgClass = m_MsgTrace
            Case MESSAGE_CLASS.MSG_ERROR
                sMsgClass = m_MsgError
                Row.Style = flxComm.Styles("MsgError")
            Case MESSAGE_CLASS.MSG_FDTCALL
                sMsgClass = m_MsgFDTCall
                Row.Style = flxComm.Styles("MsgFDTCall")
            Case MESSAGE_CLASS.MSG_COM
                sMsgClass = m_MsgCom
            Case Else
                sMsgClass = m_MsgUnknown
        End Select
        flxComm.SetData(Row.SafeIndex, CCOLMSGCLASS, sMsgClass)
        flxComm.SetUserData(Row.SafeIndex, CCOLMSGCLASS, MsgClass)

        Dim msg As String = MsgText
        ' "-" lowers the depth before the text is indented and "+" raises it afterwards, so an
        ' opening and its closing line align. Example: "+A" at depth 0 shows unindented and sets
        ' depth 1, "x" shows as " x", then "-A" returns to depth 0 and shows unindented. Depth
        ' never goes below 0.
        If Mid(msg, 1, 1) = "-" Then
            m_StackDepth -= 1
            If m_StackDepth < 0 Then
                m_StackDepth = 0
            End If
        End If
        If m_StackDepth > 0 Then
            msg = Space(CInt(m_StackDepth)) & msg
        End If
        flxComm.SetData(Row.SafeIndex, CCOLMSGTEXT, msg)
        If Mid(MsgText, 1, 1) = "+" Then
            m_StackDepth += 1
        End If

        ' Row height follows the text so that multi-line messages stay readable.
        flxComm.AutoSizeRow(Row.SafeIndex)

        ' Only recording mode trims; rows loaded from a file in display mode are never cut by the
        ' limit.
        If Not m_DisplayMode Then
            LimitLogLen()
        End If

        flxComm.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Fills the ByRef outputs from the descriptor and returns True when the entry must be dropped.
    ''' Names come from the IPACTwareInfomation interface, falling back to the type name when the
    ''' cast throws. A descriptor that has a destination is classed MSG_FDTCALL whatever its Typ;
    ''' otherwise warning and error both map to MSG_ERROR, and a Typ not listed stays MSG_UNKNOWN.
    ''' </summary>
    Private Function IsFilteredLog(ByVal desc As PWID.IPACTwareLogDescriptor, ByRef Source As String, ByRef SourceType As PWID.PACTwareEnumObjectTyp, ByRef Destination As String, ByRef DestinationType As PWID.PACTwareEnumObjectTyp, ByRef MsgClass As MESSAGE_CLASS, ByRef TimeStamp As Date) As Boolean
        MsgClass = MESSAGE_CLASS.MSG_UNKNOWN
        SourceType = 0
        Source = ""

        If Not desc.Source Is Nothing Then
            SourceType = desc.Source.typ
            Try
                Dim ObjInfo As PWID.IPACTwareInfomation = CType(desc.Source, PWID.IPACTwareInfomation)
                Source = ObjInfo.Name
            Catch ex As Exception
                Source = TypeName(desc.Source)
            End Try
        End If

        DestinationType = 0
        Destination = ""

        If TypeOf (desc) Is PWID.IPACTwareLogDescriptor3 Then
            Dim desc3 As PWID.IPACTwareLogDescriptor3 = CType(desc, PWID.IPACTwareLogDescriptor3)
            If Not desc3.Destination Is Nothing Then
                MsgClass = MESSAGE_CLASS.MSG_FDTCALL
                DestinationType = desc3.Destination.typ
                Try
                    Dim ObjInfo As PWID.IPACTwareInfomation = CType(desc3.Destination, PWID.IPACTwareInfomation)
                    Destination = ObjInfo.Name
                Catch ex As Exception
                    Destination = TypeName(desc3.Destination)
                End Try
            End If
        End If

        If Not (MsgClass = MESSAGE_CLASS.MSG_FDTCALL) Then
            Select Case desc.Typ
                Case PWID.PACTwareEnumLogTyp.ID_LOG_DEBUG
                    MsgClass = MESSAGE_CLASS.MSG_DEBUG
                Case PWID.PACTwareEnumLogTyp.ID_LOG_TRACE
                    MsgClass = MESSAGE_CLASS.MSG_TRACE
                Case PWID.PACTwareEnumLogTyp.ID_LOG_WARNING, PWID.PACTwareEnumLogTyp.ID_LOG_ERROR
                    MsgClass = MESSAGE_CLASS.MSG_ERROR
                Case PWID.PACTwareEnumLogTyp.ID_LOG_COM
                    MsgClass = MESSAGE_CLASS.MSG_COM
            End Select
        End If

        ' The timestamp is the time of processing, so entries replayed in Initialise all carry the
        ' time the monitor opened rather than when they were logged.
        TimeStamp = Now()
        Return IsFilteredGridEntry(Source, Destination, TimeStamp, MsgClass, desc.Description)
    End Function

    ''' <summary>
    ''' Returns True at the first failing check, in this order: source pattern, destination pattern,
    ''' class flag, message text pattern, then (display mode only) the time window. m_DisplayMode
    ''' selects the Rec* or Disp* values. MSG_UNKNOWN matches no Case, so the class check never
    ''' hides it.
    ''' </summary>
    Private Function IsFilteredGridEntry(ByVal Source As String, ByVal Destination As String, ByVal TimeStamp As Date, ByVal MsgClass As MESSAGE_CLASS, ByVal MsgText As String) As Boolean
        If Not m_DisplayMode Then
            If Len(m_RecFilterRegExSource) > 0 Then
                If Not IsRegExMatch(m_RecFilterRegExSource, Source) Then
                    Return True
                End If
            End If
            If Len(m_RecFilterRegExDest) > 0 Then
                If Not IsRegExMatch(m_RecFilterRegExDest, Destination) Then
                    Return True
                End If
            End If
        Else
            If Len(m_DispFilterRegExSource) > 0 Then
                If Not IsRegExMatch(m_DispFilterRegExSource, Source) Then
                    Return True
                End If
            End If
            If Len(m_DispFilterRegExDest) > 0 Then
                If Not IsRegExMatch(m_DispFilterRegExDest, Destination) Then
                    Return True
                End If
            End If
        End If

        Select Case MsgClass
            Case MESSAGE_CLASS.MSG_FDTCALL
                If IIf(m_DisplayMode, Not m_DispMsgFDTCall, Not m_RecMsgFDTCall) Then
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_DEBUG
                If IIf(m_DisplayMode, Not m_DispMsgDebug, Not m_RecMsgDebug) Then
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_TRACE
                If IIf(m_DisplayMode, Not m_DispMsgTrace, Not m_RecMsgTrace) Then
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_ERROR
                If IIf(m_DisplayMode, Not m_DispMsgError, Not m_RecMsgError) Then
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_COM
                If IIf(m_DisplayMode, Not m_DispMsgCom, Not m_RecMsgCom) Then
                    Return True
                End If
        End Select

        If Not m_DisplayMode Then
            If Len(m_RecFilterRegExMsgText) > 0 Then
                If Not IsRegExMatch(m_RecFilterRegExMsgText, MsgText) Then
                    Return True
                End If
            End If
        Else
            If Len(m_DispFilterRegExMsgText) > 0 Then
                If Not IsRegExMatch(m_DispFilterRegExMsgText, MsgText) Then
                    Return True
                End If
            End If
        End If

        ' Both bounds are inclusive: an entry stamped exactly at the start or end time stays
        ' visible.
        If m_DispFilterTimeStamp And m_DisplayMode Then
            If TimeStamp < m_DispFilterStartDateTime Then
                Return True
            End If
            If TimeStamp > m_DispFilterEndDateTime Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Trim top of LogQueue if queue too long
    ''' </summary>
    ''' <remarks>
    ''' Do not call during DisplayMode
    ''' </remarks>
    Private Sub LimitLogLen()
        ' Removes the row with the lowest entry number until m_LogLen is back at the limit; each
        ' pass scans the whole grid. With a limit of 10000 and 10001 rows, one row is removed. The
        ' row-count check stops the loop once only the header remains.
        If m_DisplayMode Then
            Return
        End If
        Dim idx As Integer
        While m_LogLen > m_RecMaxLogLen And flxComm.Rows.Count > 1
            idx = GetGridEntry(True)
            If idx > 0 Then
                ClearGridEntry(idx)
                m_nDeleted += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Filter LogList and get rid of rows without match
    ''' </summary>
    ''' <remarks>
    ''' Do not call during RecordingMode
    ''' </remarks>
    Private Sub ApplyFilter()
        ' Recomputes visibility for each data row from the values stored in the grid and recounts
        ' m_nFiltered; rows are only hidden, never removed, so a looser filter can show them
        ' again.
        If Not m_DisplayMode Then
            Return
        End If

        m_nFiltered = 0
        For idx As Integer = 2 To flxComm.Rows.Count
            ' The class is read from user data and cast back to the enum, because the cell text is
            ' the localised label.
            If Not IsFilteredGridEntry(CStr(flxComm.GetData(idx - 1, CCOLSOURCE)), CStr(flxComm.GetData(idx - 1, CCOLDESTINATION)), _
                                        CDate(flxComm.GetData(idx - 1, CCOLTIMESTAMP)), CType(CInt(flxComm.GetUserData(idx - 1, CCOLMSGCLASS)), MESSAGE_CLASS), _
                                        CStr(flxComm.GetData(idx - 1, CCOLMSGTEXT))) Then
                flxComm.Rows(idx - 1).Visible = True
            Else
                flxComm.Rows(idx - 1).Visible = False
                m_nFiltered += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' RecordingMode: delete filtered rows
    ''' </summary>
    ''' <remarks>
    ''' Do not call during DisplayMode
    ''' </remarks>
    Private Sub ClearFilteredLogs()
        ' Walks from the last row to the first so that removing a row does not shift rows still to
        ' be visited; removing row 3 leaves rows 1 and 2 at their indices.
        If m_DisplayMode Then
            Return
        End If
        flxComm.SuspendLayout()
        For idx As Integer = flxComm.Rows.Count To 2 Step -1
            If Not flxComm.Rows(idx - 1).Visible Then
                ClearGridEntry(idx - 1)
            End If
        Next
        flxComm.ResumeLayout(False)
        m_StackDepth = 0
        Interlocked.Exchange(m_nFiltered, 0)
    End Sub

    ''' <summary>
    ''' RecordingMode: set filtered rows to visible 
    ''' </summary>
    ''' <remarks>
    ''' Do not call during DisplayMode
    ''' </remarks>
    Private Sub ResetFilter()
        ' Makes each row visible again when returning to recording mode, since the Rec* filters
        ' were already applied at arrival and hidden rows only come from display filtering.
        If m_DisplayMode Then
            Return
        End If
        flxComm.SuspendLayout()
        For idx As Integer = 2 To flxComm.Rows.Count
            flxComm.Rows(idx - 1).Visible = True
        Next
        flxComm.ResumeLayout(False)
        m_StackDepth = 0
        Interlocked.Exchange(m_nFiltered, 0)
    End Sub

    ''' <summary>
    ''' Removes one grid row and keeps m_LogLen at 0 or above.
    ''' </summary>
    Private Sub ClearGridEntry(ByVal index As Integer)
        m_LogLen -= 1
        If m_LogLen < 0 Then
            m_LogLen = 0
        End If
        flxComm.Rows.Remove(index)
    End Sub

    ''' <summary>
    ''' Reads the timestamp of the row with the lowest or highest entry number, which need not be
    ''' the earliest or latest time. Returns False on an empty grid and leaves TimeStamp unchanged.
    ''' </summary>
    Private Function GetTimeStamp(ByVal first As Boolean, ByRef TimeStamp As Date) As Boolean
        Dim idx As Integer = GetGridEntry(first)
        If idx > 0 Then
            TimeStamp = CDate(flxComm.GetData(idx, CCOLTIMESTAMP))
        End If
        Return idx > 0
    End Function

    ''' <summary>
    ''' Same lookup as GetTimeStamp but returns the integer entry number kept in user data.
    ''' </summary>
    Private Function GetEntryNr(ByVal first As Boolean, ByRef EntryNr As Integer) As Boolean
        Dim idx As Integer = GetGridEntry(first)
        If idx > 0 Then
            EntryNr = CInt(flxComm.GetUserData(idx, CCOLENTRYNUMBER))
        End If
        Return idx > 0
    End Function

    ''' <summary>
    ''' Returns the grid row index (1 or more) holding the lowest entry number when first is True,
    ''' or the highest otherwise, and 0 when there are no data rows. Entry number 0 also marks
    ''' "nothing found yet": a row numbered 0 is replaced by the next row when searching for the
    ''' lowest, and is never picked when searching for the highest.
    ''' </summary>
    Private Function GetGridEntry(ByVal first As Boolean) As Integer
        Dim evalEntry As Integer
        Dim evalIndex As Integer
        Dim resultEntry As Integer = 0
        Dim resultIndex As Integer = 0
        For evalIndex = 2 To flxComm.Rows.Count
            'flxComm.GetData(evalIndex - 1, CCOLENTRYNUMBER) would result in humongous String-Number compare
            evalEntry = CInt(flxComm.GetUserData(evalIndex - 1, CCOLENTRYNUMBER))
            If first Then
                If evalEntry < resultEntry Or resultEntry = 0 Then
                    resultEntry = evalEntry
                    resultIndex = evalIndex - 1
                End If
            Else
                If evalEntry > resultEntry Then
                    resultEntry = evalEntry
                    resultIndex = evalIndex - 1
                End If
            End If
        Next
        Return resultIndex
    End Function

    ''' <summary>
    ''' Reads a field written by btSave_Click as "name[n]": the returned value is the number in the
    ''' last bracket and str keeps the name. The loop joins back each earlier "[" piece so that
    ''' brackets inside the name survive; text without a numeric bracket gives 0.
    ''' </summary>
    Private Function ExtractEnumInBrackets(ByRef str As String) As Integer
        Dim num As String = PWUtil3.clsStringUtil.NextString(str, "[", "", False)
        While str.IndexOf("[") >= 0
            num &= "[" & PWUtil3.clsStringUtil.NextString(str, "[", "", False)
        End While
        Dim strNum As String = PWUtil3.clsStringUtil.NextString(str, "]", "", False)
        str = num
        If IsNumeric(strNum) Then
            Return CInt(strNum)
        End If
        Return 0
    End Function

#End Region

#Region " find next/previous to FilterRegExpression "

    ''' <summary>
    ''' Return false if no subsequent entry matches FilterRegExpression
    ''' </summary>
    Friend Function HasNextGridEntry(ByVal pattern As String) As Boolean
        ' Checks for a match without changing the selection, e.g. to enable navigation buttons.
        Return FindGridEntry(pattern, True, False)
    End Function

    ''' <summary>
    ''' Return false if no previous entry matches FilterRegExpression
    ''' </summary>
    Friend Function HasPreviousGridEntry(ByVal pattern As String) As Boolean
        Return FindGridEntry(pattern, False, False)
    End Function

    ''' <summary>
    ''' Return false if no subsequent entry matches FilterRegExpression
    ''' </summary>
    Friend Function GotoNextGridEntry(ByVal pattern As String) As Boolean
        ' Like HasNextGridEntry but also selects the found row and scrolls to it.
        Return FindGridEntry(pattern, True, True)
    End Function

    ''' <summary>
    ''' Return false if no previous entry matches FilterRegExpression
    ''' </summary>
    Friend Function GotoPreviousGridEntry(ByVal pattern As String) As Boolean
        Return FindGridEntry(pattern, False, True)
    End Function

    ''' <summary>
    ''' Return false if no prior or subsequent entry matches FilterRegExpression
    ''' </summary>
    ''' <param name="NextEntry">False to search backwards</param>
    Private Function FindGridEntry(ByVal FilterRegExpression As String, ByVal NextEntry As Boolean, ByVal DoSelect As Boolean) As Boolean
        ' Searches from the last selected row forward or the first selected row backward; with no
        ' selection it starts before row 1 or after the last row. Hidden rows are skipped and an
        ' empty pattern matches the next visible row. The loop bounds keep the header row 0 out:
        ' with 5 grid rows a forward search visits rows 1 to 4.
        Dim iter As Integer
        Dim row As Row
        Dim found As Boolean = False
        Dim Text As String
        If flxComm.Rows.Selected.Count >= 1 Then
            If NextEntry Then
                iter = flxComm.Rows.Selected(flxComm.Rows.Selected.Count - 1).SafeIndex
            Else
                iter = flxComm.Rows.Selected(0).SafeIndex
            End If
        Else
            If NextEntry Then
                iter = 0
            Else
                iter = flxComm.Rows.Count
            End If
        End If
        Do While (NextEntry And flxComm.Rows.Count > iter + 1) Or (Not NextEntry And iter > 1)
            iter += IIf(NextEntry, 1, -1)
            If flxComm.Rows(iter).Visible Then
                Text = CStr(flxComm.GetData(iter, CCOLMSGTEXT))
                If Len(FilterRegExpression) > 0 Then
                    If IsRegExMatch(FilterRegExpression, Text) Then
                        found = True
                        Exit Do
                    End If
                Else
                    found = True
                    Exit Do
                End If
            End If
        Loop
        ' Only with DoSelect is the selection replaced by the found row; otherwise the result is
        ' reported with no change to the grid.
        If found And DoSelect Then
            For Each row In flxComm.Rows.Selected
                row.Selected = False
            Next
            flxComm.Rows(iter).Selected = True
            flxComm.ShowCell(iter, 0)
            Return True
        Else
            Return found
        End If
    End Function

    ''' <summary>
    ''' If only one row (=log-entry) is selected this sub will return its contents by reference
    ''' </summary>
    Friend Function GetSelectedGridEntry(ByRef EntryNr As Integer, _
                                    ByRef Source As String, ByRef Destination As String, ByRef TimeStamp As Date, _
                                    ByRef MsgClass As MESSAGE_CLASS, ByRef MsgText As String) As Boolean
        ' Works only with exactly one selected row. The entry number is parsed from the cell text,
        ' while the class comes from user data as the enum.
        If flxComm.Rows.Selected.Count = 1 Then
            Dim idx As Integer = flxComm.Rows.Selected(0).SafeIndex
            EntryNr = CInt(CStr(flxComm.GetData(idx, CCOLENTRYNUMBER)))
            Source = CStr(flxComm.GetData(idx, CCOLSOURCE))
            Destination = CStr(flxComm.GetData(idx, CCOLDESTINATION))
            TimeStamp = CDate(flxComm.GetData(idx, CCOLTIMESTAMP))
            MsgClass = CType(CInt(flxComm.GetUserData(idx, CCOLMSGCLASS)), MESSAGE_CLASS)
            MsgText = CStr(flxComm.GetData(idx, CCOLMSGTEXT))
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " windows-specific timestamp format (CurrentCulture) "

    ''' <summary>
    ''' Builds the timestamp display format from the current culture: milliseconds are appended to
    ''' the seconds of the long time pattern and the short date is prefixed with two spaces.
    ''' "HH:mm:ss" becomes "HH:mm:ss.fff"; a pattern using single "m" and "s" gets "s.fff" instead.
    ''' </summary>
    Friend Function GetTimeStampFormat() As String
        Dim Format As String = DateTimeFormatInfo.CurrentInfo.LongTimePattern
        If InStr(Format, "mm", CompareMethod.Binary) > 0 Then
            'With time-format in LongTimePattern take ms from end
            Format = Format.Replace("ss", "ss.fff")
        ElseIf InStr(Format, "m", CompareMethod.Binary) > 0 Then
            'seconds are mandatory in current cultureinfo
            Format = Format.Replace("s", "s.fff")
        End If
        Format = DateTimeFormatInfo.CurrentInfo.ShortDatePattern & "  " & Format
        Return Format
    End Function

#End Region

#End Region

#Region " implementing IPACTwareControl "

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            'Keep in sync with PWDemoAddIn.pwConfigurationMonitoring.ShowMonitor
            Return "{9D188F36-B1E5-410b-A9A1-FA683F5B9236}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareInfomation_Icon() As System.Drawing.Icon
        Get
            ' The icon is an embedded resource looked up relative to this type.
            Return New Drawing.Icon(Me.GetType(), "MONITOR.ICO")
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the sinks and m_Source are stored first because LoadSettings, the language
    ''' helper and SetLanguage use them, the event sink is registered, and then the log entries
    ''' already held by the log object are replayed through the same filter as OnAdd. Entries that
    ''' fail the filter are only counted in m_nFiltered.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim desc As PWID.IPACTwareLogDescriptor
        Dim strSource As String = ""
        Dim strDestination As String = ""
        Dim SourceType As PWID.PACTwareEnumObjectTyp
        Dim DestinationType As PWID.PACTwareEnumObjectTyp
        Dim MsgClass As MESSAGE_CLASS
        Dim datTimeStamp As Date
        Dim intIndex As Integer

        m_PWEvent = eventsink
        m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
        m_Source = CType(srcobj, clsAddin)
        ' Records this window's id on the owner so it can find the open monitor; Unload clears it
        ' again.
        m_Source.MonitorWndId = CType(m_PWWindow, PWID.IPACTwareDescriptor).id

        LoadSettings()
        m_Language = New PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)
        PWBOLog.AddEventSink(Me)
        SetLanguage()

        If Not m_DisplayMode Then
            For intIndex = 1 To PWBOLog.LogCount
                desc = PWBOLog.LogItem(intIndex)
                If Not IsFilteredLog(desc, strSource, SourceType, strDestination, DestinationType, MsgClass, datTimeStamp) Then
                    AddLog(desc, strSource, SourceType, strDestination, DestinationType, MsgClass, datTimeStamp)
                Else
                    Interlocked.Increment(m_nFiltered)
                End If
            Next
        End If

        UpdateButtons()

        Return True
    End Function

    ''' <summary>
    ''' Saves the column layout while the grid still exists, notifies the host, drops the references
    ''' and then stops listening to log events.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Unload() As Boolean
        SaveSettings()
        m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Source.MonitorWndId = ""
        m_Source = Nothing
        If Not PWBOLog Is Nothing Then
            PWBOLog.RemoveEventSink(Me)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The getter and setter both go through m_Source, so they work only between Initialise and
    ''' Unload; setting a value also refreshes all texts via SetLanguage.
    ''' </summary>
    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return m_Source.MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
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

#Region " implementing IPACTwareLogEvents "

    ''' <summary>
    ''' Signatures match AddLog and ClearLogs so that BeginInvoke can call them on the UI thread.
    ''' </summary>
    Private Delegate Sub AddLogDelegate(ByVal desc As PWID.IPACTwareLogDescriptor, ByVal Source As String, ByVal SourceType As PWID.PACTwareEnumObjectTyp, ByVal Destination As String, _
                                        ByVal DestinationType As PWID.PACTwareEnumObjectTyp, ByVal MsgClass As MESSAGE_CLASS, ByVal TimeStamp As Date)
    Private Delegate Sub ClearLogsDelegate()

    ''' <summary>
    ''' Called for each new log entry. Display mode ignores live entries so loaded file content is
    ''' not mixed with them. Filtering runs on the calling thread; only the grid update is passed to
    ''' the UI thread when needed.
    ''' </summary>
    Public Sub OnAdd(ByVal id As String) Implements PWID.IPACTwareLogEvents.OnAdd
        Dim desc As PWID.IPACTwareLogDescriptor
        Dim strSource As String = ""
        Dim strDestination As String = ""
        Dim SourceType As PWID.PACTwareEnumObjectTyp
        Dim DestinationType As PWID.PACTwareEnumObjectTyp
        Dim MsgClass As MESSAGE_CLASS
        Dim datTimeStamp As Date

        If m_DisplayMode Then
            Return
        End If

        desc = PWBOLog.LogItem(id)
        ' An id that no longer resolves to an entry is ignored.
        If desc Is Nothing Then Return

        If Not IsFilteredLog(desc, strSource, SourceType, strDestination, DestinationType, MsgClass, datTimeStamp) Then
            If m_Thread Is Thread.CurrentThread() Then
                AddLog(desc, strSource, SourceType, strDestination, DestinationType, MsgClass, datTimeStamp)
            Else
                'PWUtil-thread watches WorkQueue, therefore we have to wait until it delivers
                'using Invoke (unlike IPACTware) can cause Visual basic Deadlock
                Me.BeginInvoke(m_AddLogDelegate, desc, strSource, SourceType, strDestination, _
                                DestinationType, MsgClass, datTimeStamp)
            End If
        Else
            Interlocked.Increment(m_nFiltered)
        End If
    End Sub

    ''' <summary>
    ''' Clears the grid on the owning thread; from any other thread the clear is queued with
    ''' BeginInvoke.
    ''' </summary>
    Public Sub OnClear() Implements PWID.IPACTwareLogEvents.OnClear
        If m_Thread Is Thread.CurrentThread() Then
            ClearLogs()
        Else
            'currently only called by Clear method of IPACTwareLog-interface
            Me.BeginInvoke(m_ClearLogsDelegate)
        End If
    End Sub

#End Region

#Region " handling window events "

    ''' <summary>
    ''' Filter settings are read here, before Initialise replays the log, so the Rec* filters are in
    ''' place for that replay.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        GetMonitorSettings()

        ' The timestamp column shows values in the culture-based format from GetTimeStampFormat,
        ' while files always use CCSVTIMESTAMPFORMAT.
        flxComm.Cols(CCOLTIMESTAMP).Format = GetTimeStampFormat()

        m_AddLogDelegate = New AddLogDelegate(AddressOf AddLog)
        m_ClearLogsDelegate = New ClearLogsDelegate(AddressOf ClearLogs)

        ' The separator label gets a fixed width of 0 in the button bar.
        ButtonBar.UseMaxLeftOffset = True
        ButtonBar.SetMinWidth(lblSep, 0)
        ButtonBar.SetMaxWidth(lblSep, 0)
    End Sub

    ''' <summary>
    ''' In recording mode the grid is cleared through the log object, which reaches ClearLogs via
    ''' OnClear; in display mode only the grid content is cleared.
    ''' </summary>
    Private Sub btClear_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles btClear.Click
        If Not m_DisplayMode Then
            PWBOLog.Clear()    ' asynchronous call, will copy into gridview again
        Else
            ClearLogs()        'display logs in memory
        End If
        Return
    End Sub

    ''' <summary>
    ''' Writes a header line of column names in current column order, then one line per visible row,
    ''' so rows hidden by filters are left out. Source, destination and class get a "[n]" suffix
    ''' with their stored number when it is above 0, e.g. "Device[3]", which ExtractEnumInBrackets
    ''' reads back.
    ''' </summary>
    Private Sub btSave_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles btSave.Click
        Dim idx As Integer
        Dim idc As Integer
        Dim fnr As Short
        Dim strFilename As String
        Dim strCol As String
        Dim strLine As String
        Dim rowData() As String = New String(flxComm.Cols.Count - 1) {}

        strCol = ""
        If comdlgSave.ShowDialog = DialogResult.OK Then
            strFilename = comdlgSave.FileName()
            ' Any failure from here jumps to SkipCapture, which closes the file and shows the
            ' error; the Exit Sub before the label keeps a successful run out of the handler.
            On Error GoTo SkipCapture
            fnr = CShort(FreeFile())
            FileOpen(fnr, strFilename, OpenMode.Output)

            For idc = 1 To flxComm.Cols.Count
                rowData.SetValue(flxComm.Cols(idc - 1).Name.Replace(CCSVDELIMITER, CDELIMREPLACER), idc - 1)
            Next
            strLine = Join(rowData, CCSVDELIMITER)
            PrintLine(fnr, strLine)

            For idx = 2 To flxComm.Rows.Count
                If flxComm.Rows(idx - 1).Visible Then
                    For idc = 1 To flxComm.Cols.Count
                        Select Case flxComm.Cols(idc - 1).Name
                            Case CCOLENTRYNUMBER
                                strCol = CStr(flxComm.GetData(idx - 1, CCOLENTRYNUMBER))
                            Case CCOLSOURCE
                                strCol = CStr(flxComm.GetData(idx - 1, CCOLSOURCE))
                                If flxComm.GetUserData(idx - 1, CCOLSOURCE) > 0 Then
                                    strCol &= "[" & CStr(flxComm.GetUserData(idx - 1, CCOLSOURCE)) & "]"
                                End If
                            Case CCOLDESTINATION
                                strCol = CStr(flxComm.GetData(idx - 1, CCOLDESTINATION))
                                If flxComm.GetUserData(idx - 1, CCOLDESTINATION) > 0 Then
                                    strCol &= "[" & CStr(flxComm.GetUserData(idx - 1, CCOLDESTINATION)) & "]"
                                End If
                            Case CCOLTIMESTAMP
                                ' The fixed format is independent of the culture so that
                                ' btOpen_Click can parse it back with ParseExact.
                                strCol = Format(flxComm.GetData(idx - 1, CCOLTIMESTAMP), CCSVTIMESTAMPFORMAT)
                            Case CCOLMSGCLASS
                                strCol = CStr(flxComm.GetData(idx - 1, CCOLMSGCLASS))
                                If flxComm.GetUserData(idx - 1, CCOLMSGCLASS) > 0 Then
                                    strCol &= "[" & CStr(flxComm.GetUserData(idx - 1, CCOLMSGCLASS)) & "]"
                                End If
                            Case CCOLMSGTEXT
                                strCol = CStr(flxComm.GetData(idx - 1, CCOLMSGTEXT))
                        End Select
                        rowData.SetValue(strCol.Replace(CCSVDELIMITER, CDELIMREPLACER), idc - 1)
                    Next
                    strLine = Join(rowData, CCSVDELIMITER)
                    PrintLine(fnr, strLine)
                End If
            Next idx
            FileClose(fnr)
            Exit Sub
SkipCapture:
            Dim exSave As Exception = Err.GetException()
            On Error Resume Next
            FileClose(fnr)
            On Error GoTo 0
            ShowExeption(exSave)
        End If
        Return
    End Sub

    ''' <summary>
    ''' Loads a CSV file written by btSave_Click into the grid (the button is enabled only in
    ''' display mode). The header line decides which position holds which field; a missing field
    ''' keeps index 0 and never matches, because positions start at 1. Values are declared outside
    ''' the line loop, so a line lacking a field reuses the value from the line before.
    ''' </summary>
    Private Sub btOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOpen.Click

        Dim strPart As String
        Dim strLine As String
        Dim arrLine() As String
        Dim entnum As Integer = 0
        Dim fnr As Short
        Dim file As String
        Dim i As Integer
        Dim intEntryNr As Integer
        Dim intSource As Integer
        Dim intDest As Integer
        Dim intTimeStamp As Integer
        Dim intMsgClass As Integer
        Dim intMsgText As Integer
        Dim datTimeStamp As Date = Nothing
        Dim Source As String = ""
        Dim SourceType As PWID.PACTwareEnumObjectTyp = 0
        Dim Destination As String = ""
        Dim DestinationType As PWID.PACTwareEnumObjectTyp = 0
        Dim MsgClass As MESSAGE_CLASS = MESSAGE_CLASS.MSG_UNKNOWN
        Dim MsgText As String = ""

        If comdlgOpen.ShowDialog = DialogResult.OK Then
            file = comdlgOpen.FileName
            On Error GoTo SkipFile
            fnr = CShort(FreeFile())
            FileOpen(fnr, file, OpenMode.Input)
            Seek(fnr, 1)

            'Get Spaltenbeschreibung
            ClearLogs()
            ' The first line must be the header; data begin on the second line.
            strLine = LineInput(fnr)

            ' Splitting at every comma works because btSave_Click replaced commas inside fields.
            arrLine = Split(strLine, ",", -1, CompareMethod.Binary)
            For i = 1 To arrLine.Length
                strPart = Trim(CStr(arrLine.GetValue(i - 1)))
                Select Case strPart
                    Case CCOLENTRYNUMBER
                        intEntryNr = i
                    Case CCOLSOURCE
                        intSource = i
                    Case CCOLDESTINATION
                        intDest = i
                    Case CCOLTIMESTAMP
                        intTimeStamp = i
                    Case CCOLMSGCLASS
                        intMsgClass = i
                    Case CCOLMSGTEXT
                        intMsgText = i
                End Select
            Next i

            'Get Logeinträge
            i = 1
            ' Each line becomes one grid row with the entry number from the file rather than a new
            ' one.
            While Not EOF(fnr)
                i += 1
                strLine = LineInput(fnr)
                arrLine = Split(strLine, ",", -1, CompareMethod.Binary)
                For intIndex As Integer = 1 To arrLine.Length
                    strPart = Trim(CStr(arrLine.GetValue(intIndex - 1)))
                    Select Case intIndex
                        Case intEntryNr
                            If IsNumeric(strPart) Then
                                entnum = CInt(strPart)
                            End If
                        Case intSource
                            SourceType = CType(ExtractEnumInBrackets(strPart), PWID.PACTwareEnumObjectTyp)
                            Source = strPart
                        Case intDest
                            DestinationType = CType(ExtractEnumInBrackets(strPart), PWID.PACTwareEnumObjectTyp)
                            Destination = strPart
                        Case intTimeStamp
                            ' Timestamp parse errors are ignored; resetting to Nothing first means
                            ' a bad value gives the empty date instead of the previous line's
                            ' time.
                            On Error Resume Next
                            datTimeStamp = Nothing
                            datTimeStamp = DateTime.ParseExact(strPart, CCSVTIMESTAMPFORMAT, CultureInfo.CurrentCulture)
                            On Error GoTo SkipFile
                        Case intMsgClass
                            MsgClass = CType(ExtractEnumInBrackets(strPart), MESSAGE_CLASS)
                        Case intMsgText
                            MsgText = strPart
                    End Select
                Next
                ' Called in display mode, so AddGridEntry skips LimitLogLen and no row limit
                ' applies.
                AddGridEntry(entnum, Source, SourceType, Destination, DestinationType, datTimeStamp, MsgClass, MsgText)
            End While
            FileClose(fnr)
            ' Rows are loaded unfiltered, then the display filters hide rows that fail them.
            ApplyFilter()
            Exit Sub
SkipFile:
            Dim exOpen As Exception = Err.GetException()
            On Error Resume Next
            FileClose(fnr)
            On Error GoTo 0
            ' Rows loaded before the error stay in the grid, so the filter is applied to them too.
            ApplyFilter()
            ShowExeption(exOpen)
        End If
    End Sub

    ''' <summary>
    ''' Passes the timestamps of the lowest and highest numbered rows to the dialog, or the current
    ''' time when the grid is empty. After OK the settings are read again and applied the way the
    ''' current mode needs.
    ''' </summary>
    Private Sub btSettings_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles btSettings.Click
        Dim dtFirst As Date
        Dim dtLast As Date
        If Not GetTimeStamp(True, dtFirst) Then
            dtFirst = Now()
        End If
        If Not GetTimeStamp(False, dtLast) Then
            dtLast = Now()
        End If
        Dim frm As New frmMonitorSettings
        If frm.ShowDialog(m_Source.MainLanguage, m_DisplayMode, dtFirst, dtLast) Then
            GetMonitorSettings()
            If m_DisplayMode Then
                ApplyFilter()
            Else
                LimitLogLen()
            End If
        End If
        frm = Nothing
        Return
    End Sub

    ''' <summary>
    ''' Shared handler for both mode buttons; the sender decides the mode. Entering display mode
    ''' hides rows by the Disp* filters; entering recording mode shows each row again and trims to
    ''' the row limit, which also applies to rows loaded from a file.
    ''' </summary>
    Private Sub btModes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btRecMode.Click, btDispMode.Click
        m_DisplayMode = (sender Is btDispMode)
        UpdateButtons()
        If m_DisplayMode Then
            ApplyFilter()
        Else
            ResetFilter()
            LimitLogLen()
        End If
    End Sub

    ''' <summary>
    ''' Only the button for the inactive mode is enabled, and files can be opened only in display
    ''' mode.
    ''' </summary>
    Private Sub UpdateButtons()
        btRecMode.Enabled = m_DisplayMode
        btDispMode.Enabled = Not m_DisplayMode
        btOpen.Enabled = m_DisplayMode
    End Sub

    ''' <summary>
    ''' The column menu items appear only when the context menu is opened over the header row.
    ''' </summary>
    Private Sub cmnComm_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnComm.Popup
        mnColumnSource.Visible = (flxComm.MouseRow = 0)
        mnColumnDestination.Visible = (flxComm.MouseRow = 0)
        mnColumnTimeStamp.Visible = (flxComm.MouseRow = 0)
        mnColumnMsgClass.Visible = (flxComm.MouseRow = 0)
        mnColumnMsgText.Visible = (flxComm.MouseRow = 0)
    End Sub

    ''' <summary>
    ''' Toggles the checked state of the clicked item, then UpdateMenus applies all five states to
    ''' the grid.
    ''' </summary>
    Private Sub mnColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnColumnSource.Click, mnColumnDestination.Click, mnColumnTimeStamp.Click, mnColumnMsgClass.Click, mnColumnMsgText.Click
        Try
            TraceIn()
            If sender Is mnColumnSource Then
                mnColumnSource.Checked = Not mnColumnSource.Checked
            ElseIf sender Is mnColumnDestination Then
                mnColumnDestination.Checked = Not mnColumnDestination.Checked
            ElseIf sender Is mnColumnTimeStamp Then
                mnColumnTimeStamp.Checked = Not mnColumnTimeStamp.Checked
            ElseIf sender Is mnColumnMsgClass Then
                mnColumnMsgClass.Checked = Not mnColumnMsgClass.Checked
            ElseIf sender Is mnColumnMsgText Then
                mnColumnMsgText.Checked = Not mnColumnMsgText.Checked
            End If
            UpdateMenus()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub UpdateMenus()
        Try
            TraceIn()
            flxComm.SuspendLayout()
            flxComm.Cols(CCOLSOURCE).Visible = mnColumnSource.Checked
            flxComm.Cols(CCOLDESTINATION).Visible = mnColumnDestination.Checked
            flxComm.Cols(CCOLTIMESTAMP).Visible = mnColumnTimeStamp.Checked
            flxComm.Cols(CCOLMSGCLASS).Visible = mnColumnMsgClass.Checked
            flxComm.Cols(CCOLMSGTEXT).Visible = mnColumnMsgText.Checked
            ' The last column is stretched only while at least one of the optional columns is
            ' visible.
            flxComm.ExtendLastCol = (mnColumnSource.Checked Or mnColumnDestination.Checked Or mnColumnTimeStamp.Checked Or mnColumnMsgClass.Checked Or mnColumnMsgText.Checked)
            flxComm.ResumeLayout(True)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub flxComm_BeforeSort(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.SortColEventArgs) Handles flxComm.BeforeSort
        'prevent comparison of FixedRowTexts
        ResetSortState()
        'allow sort order to toggle between asc and desc
        If e.Col = flxComm.Cols(CCOLTIMESTAMP).SafeIndex Then
            ' The grid's own sort is cancelled for the timestamp column and replaced by Sort(Me),
            ' which uses Compare; other columns keep the grid's sort.
            e.Cancel = True
            If flxComm.Cols(CCOLTIMESTAMP).Sort = SortFlags.Ascending Then
                flxComm.Cols(CCOLTIMESTAMP).Sort = SortFlags.Descending
                flxComm.SetCellImage(0, flxComm.Cols(CCOLTIMESTAMP).SafeIndex, flxComm.Glyphs(GlyphEnum.Descending))
            Else
                flxComm.Cols(CCOLTIMESTAMP).Sort = SortFlags.Ascending
                flxComm.SetCellImage(0, flxComm.Cols(CCOLTIMESTAMP).SafeIndex, flxComm.Glyphs(GlyphEnum.Ascending))
            End If
            flxComm.Sort(Me)
        End If
    End Sub

    ''' <summary>IComparer.Compare</summary>
    ''' <remarks>
    ''' It may seem more intuitive to implement IComparer in FlexGrid rather than monitor-control,
    ''' but if you do it like this FlexGrid.Compare is called with offset Columns in which flxComm.Row.AddOffset already was added
    ''' (1 in our case because Row0 holds ColumnNames)
    ''' </remarks>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' Compares two rows by timestamp and breaks ties by entry number; descending order negates
        ' the result. Two rows with the same time and entries 4 and 9 give a negative value
        ' ascending and a positive one descending.
        Dim retVal As Integer
        If flxComm.GetData(CInt(x.SafeIndex), CCOLTIMESTAMP) = flxComm.GetData(CInt(y.SafeIndex), CCOLTIMESTAMP) Then
            retVal = flxComm.GetData(CInt(x.SafeIndex), CCOLENTRYNUMBER).CompareTo(flxComm.GetData(CInt(y.SafeIndex), CCOLENTRYNUMBER))
        Else
            retVal = flxComm.GetData(CInt(x.SafeIndex), CCOLTIMESTAMP).CompareTo(flxComm.GetData(CInt(y.SafeIndex), CCOLTIMESTAMP))
        End If
        If flxComm.Cols(CCOLTIMESTAMP).Sort = SortFlags.Descending Then
            retVal *= -1
        End If
        Compare = retVal
    End Function

    ''' <summary>
    ''' clears highlighting of current sort column
    ''' </summary>
    ''' <remarks>
    ''' clear TimeStamp-Sort-Element anyway: this also maintains correct sortorder
    ''' </remarks>
    Private Sub ResetSortState()
        ' Removes only the glyph; the direction stored in the column's Sort flag is kept, so the
        ' next header click still toggles it.
        flxComm.SetCellImage(0, flxComm.Cols(CCOLTIMESTAMP).SafeIndex, Nothing)
    End Sub

    Private Sub flxComm_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxComm.DoubleClick
        ' The dialog is opened with this control as argument and disposed right after it closes.
        If flxComm.MouseRow = 0 Then Return 'Double-Click on FixedRow
        Dim frm As New frmMsgProperties(Me, m_Source.MainLanguage)
        frm.ShowDialog()
        frm.Dispose()
        frm = Nothing
    End Sub

    ''' <summary>
    ''' newRowIndex is the grid index of the single selected row, or -1 when none or several rows
    ''' are selected.
    ''' </summary>
    Public Event SelectionChanged(ByVal newRowIndex As Integer, ByVal manyRowsSelected As Boolean)
    Private Sub flxComm_SelChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxComm.SelChange
        Dim Index As Integer = -1
        If flxComm.Rows.Selected.Count = 1 Then
            Index = flxComm.Rows.Selected(0).SafeIndex
        End If
        RaiseEvent SelectionChanged(Index, flxComm.Rows.Selected.Count > 1)
    End Sub

    ''' <summary>
    ''' Enforces COL_MINWIDTH after each manual resize.
    ''' </summary>
    Private Sub flxComm__AfterResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles flxComm.AfterResizeColumn
        If flxComm.Cols(e.Col).Width < COL_MINWIDTH Then
            flxComm.Cols(e.Col).Width = COL_MINWIDTH
        End If
    End Sub

    ''' <summary>
    ''' Restores width, position and visibility of each column from stored settings, using the
    ''' current values as defaults, then UpdateMenus applies the visibility. The entry number column
    ''' has no menu item, so only its width and position are restored.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            TraceIn()
            GetColumnSettings(CCOLENTRYNUMBER, Nothing)
            GetColumnSettings(CCOLSOURCE, mnColumnSource)
            GetColumnSettings(CCOLDESTINATION, mnColumnDestination)
            GetColumnSettings(CCOLTIMESTAMP, mnColumnTimeStamp)
            GetColumnSettings(CCOLMSGCLASS, mnColumnMsgClass)
            GetColumnSettings(CCOLMSGTEXT, mnColumnMsgText)
            UpdateMenus()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Private Sub GetColumnSettings(ByVal ColName As String, ByVal mnItem As MenuItem)
        Dim col As Column = flxComm.Cols(ColName)
        col.Width = CInt(Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Width", CStr(col.Width))))
        ' Moves the column to its stored position; columns are handled one by one in this order.
        col.Move(CInt(Val(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Index", CStr(col.Index)))))
        If Not mnItem Is Nothing Then
            ' SetColumnSettings stores "1" or "0" while the default is the Boolean text of the
            ' current state; the conversion to Boolean accepts both forms.
            mnItem.Checked = CType(PWUtil3.clsRegistry.GetSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Visible", CStr(CType(col, RowCol).Visible)), Boolean)
        End If
    End Sub

    ''' <summary>
    ''' Stores width, position and visibility of each column; called from Unload so the layout is
    ''' kept for the next session.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            TraceIn()
            SetColumnSettings(CCOLENTRYNUMBER, Nothing)
            SetColumnSettings(CCOLSOURCE, mnColumnSource)
            SetColumnSettings(CCOLDESTINATION, mnColumnDestination)
            SetColumnSettings(CCOLTIMESTAMP, mnColumnTimeStamp)
            SetColumnSettings(CCOLMSGCLASS, mnColumnMsgClass)
            SetColumnSettings(CCOLMSGTEXT, mnColumnMsgText)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Visibility is taken from the menu item's checked state rather than from the column, the same
    ''' source UpdateMenus applies to the grid.
    ''' </summary>
    Private Sub SetColumnSettings(ByVal ColName As String, ByVal mnItem As MenuItem)
        Dim col As Column = flxComm.Cols(ColName)
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Width", CStr(col.Width))
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Index", CStr(col.Index))
        If Not mnItem Is Nothing Then
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Visible", CStr(IIf(mnItem.Checked, "1", "0")))
        End If
    End Sub

#End Region

End Class
