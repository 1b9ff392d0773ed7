Imports System.Reflection
Imports PWID
Imports C1.Win.C1FlexGrid
Imports PWTests.ProgramRun

''' <summary>
''' The trace monitor (015) in the program as its start joins it: it records what the kernel logs.
''' Its settings (under REG\SEC) are set as the tests expect them before each start, and its
''' window is closed again for the next start.
''' </summary>
<Collection("Kernel")> Public Class PWMonitorTests
    Implements IDisposable

    ''' <summary>
    ''' REG and SEC together name the registry section the monitor's settings live in; the
    ''' constructor, Dispose and the settings test all go through this same pair, so the values
    ''' written here are the ones the monitor finds.
    ''' </summary>
    Private Const REG As String = "Software\PACTware\PACTware 3.5\"
    Private Const SEC As String = "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"
    ''' <summary>
    ''' Not ReadOnly, because the first test disposes this run and starts a new one to check what
    ''' the program kept between starts.
    ''' </summary>
    Private m_Run As ProgramRun
    ''' <summary>
    ''' The root node; m_Valve is added below it, so a log entry can name one as source and the
    ''' other as destination.
    ''' </summary>
    Private ReadOnly m_Pump As IPACTwareProjectNode
    Private ReadOnly m_Valve As IPACTwareProjectNode

    Public Sub New()
        ' Records errors, FDT calls and communication but not debug or trace messages, keeping up
        ' to 100 rows. Display mode shows only errors and FDT calls, so in the file test the
        ' communication entry "gamma" is hidden. frmMonitor 0 makes every test start with the
        ' window closed.
        Dim d As New Dictionary(Of String, String) From {
            {"frmMonitor", "0"}, {"RecRegExSource", ""}, {"RecRegExDestination", ""}, {"RecRegExMsgText", ""}, {"RecMsgDebug", "0"},
            {"RecMsgTrace", "0"}, {"RecMsgError", "1"}, {"RecMsgFDTCall", "1"}, {"RecMsgCom", "1"}, {"RecMaxLogLen", "100"},
            {"DispRegExSource", ""}, {"DispRegExDest", ""}, {"DispRegExMsgText", ""}, {"DispMsgDebug", "0"}, {"DispMsgTrace", "0"},
            {"DispMsgError", "1"}, {"DispMsgFDTCall", "1"}, {"DispMsgCom", "0"}, {"DispFilterTimeStamp", "0"},
            {"ColumnSourceVisible", "1"}, {"ColumnSourceIndex", "1"}, {"ColumnDestinationWidth", "90"}}
        ' All values are written before ProgramRun is created, because the summary's rule is that
        ' they are set before each start.
        For Each p As KeyValuePair(Of String, String) In d
            PWUtil3.clsRegistry.SaveSettingExt(REG, SEC, p.Key, p.Value)
        Next
        ' AddNode needs the kernel, which exists only once this start has logged in.
        m_Run = New ProgramRun
        m_Pump = m_Run.AddNode("standinbusmaster")
        m_Valve = m_Run.AddNode("standindevice", m_Pump)
    End Sub

    ''' <summary>
    ''' The reset comes after the run ends. The first test shows that ending with the window open
    ''' opens it again at the next start, so writing frmMonitor first could be undone by the exit.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
        PWUtil3.clsRegistry.SaveSettingExt(REG, SEC, "frmMonitor", "0")
    End Sub

    ''' <summary>An entry of the kernel's log, from the source (to the destination).</summary>
    Private Sub Log(ByVal src As IPACTwareProjectNode, ByVal text As String, Optional ByVal typ As PACTwareEnumLogTyp = PACTwareEnumLogTyp.ID_LOG_ERROR, Optional ByVal dest As IPACTwareProjectNode = Nothing)
        ' With dest left as Nothing the Destination cell stays "", as the first test asserts. The
        ' default type appears as class "Fehler".
        CType(m_Run.Kernel, IPACTwareLog3).Add(CType(src, IPACTwareDescriptor), CType(dest, IPACTwareDescriptor), typ, text)
    End Sub

    Private Function ViewItem() As IPACTwareMenuItem
        ' Single throws unless exactly one monitor add-in is loaded. The item's Checked tells
        ' whether the window is open, and each View click toggles it.
        Return m_Run.UI.Addins.OfType(Of PWMonitor.clsAddin)().Single().GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing).Item(1)
    End Function

    ''' <summary>Clicks the monitor's item of the View menu; gives the window last opened.</summary>
    Private Function View() As Form
        ' The "&" is removed because Menu matches captions without their access-key marks.
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, ViewItem().Caption.Replace("&", ""))
        ' UI.Item is indexed up to Count, so this is the last window. When the click closes the
        ' monitor, the result is some other window, and callers that close it ignore the result.
        Return CType(m_Run.UI.Item(m_Run.UI.Count), Form)
    End Function

    Private Shared Function Grid(ByVal mon As Control) As C1FlexGrid
        ' Find searches all nested controls, so the grid is found however deeply the window holds
        ' it.
        Return Find(Of C1FlexGrid)(mon, "flxComm")
    End Function

    ''' <summary>The texts of the grid's visible rows (or of another column).</summary>
    Private Shared Function Texts(ByVal g As C1FlexGrid, Optional ByVal col As String = "MsgText") As String()
        ' Row 0 is the header, so rows 1 to Count-1 are read; for Count 4 that is rows 1, 2 and 3.
        ' Rows hidden by display mode or a time span are skipped.
        Return Enumerable.Range(1, g.Rows.Count - 1).Where(Function(r) g.Rows(r).Visible).Select(Function(r) CStr(g(r, col))).ToArray()
    End Function

    ''' <summary>Types a file name into the monitor's open/save dialog (the managed file dialog) and confirms.</summary>
    Private Shared Sub UseFile(ByVal mon As Form, ByVal dialog As String, ByVal button As String, ByVal path As String)
        ' The dialog property belongs to the ctrlMonitor that encloses the grid, so the walk goes
        ' up the parents from the grid until it reaches it.
        Dim ctrl As Control = Find(Of Control)(mon, "flxComm").Parent
        Do Until TypeOf ctrl Is PWMonitor.ctrlMonitor
            ctrl = ctrl.Parent
        Loop
        ' dialog names a non-public property, comdlgSave or comdlgOpen, read by reflection.
        Dim dlg As Object = GetType(PWMonitor.ctrlMonitor).GetProperty(dialog, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ctrl)
        ' Reads private fields of the managed FileDialog, whose name box and Open/Save button are
        ' not reachable otherwise.
        Dim field As Func(Of String, Object) = Function(n) GetType(FileDialog).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg)
        ' Exactly one modal window may appear, the file dialog itself; any extra box, such as an
        ' error, fails the test.
        Assert.Equal(1, Dialogs(Sub() Click(mon, button), Sub(f)
                                                              CType(field("fileNameComboBox"), ComboBox).Text = path
                                                              CType(field("openSaveButton"), Button).PerformClick()
                                                          End Sub))
    End Sub

    <Fact> Public Sub ViewMenuOpensTheMonitorThatRecordsTheKernelsLogAndItIsOpenAgainAtTheNextStart()
        Assert.False(ViewItem().Checked)
        Dim g As C1FlexGrid = Grid(View())
        Assert.True(ViewItem().Checked)
        ' Taken before logging, so the new entry lands at row index rows (row 0 is the header)
        ' whatever the start had already recorded.
        Dim rows As Integer = g.Rows.Count
        Log(m_Pump, "broken")
        Assert.Equal(rows + 1, g.Rows.Count)
        Assert.Equal({m_Pump.Caption, "", "Fehler", "broken"}, {"Source", "Destination", "MsgClass", "MsgText"}.Select(Function(c) CStr(g(rows, c))))
        Assert.IsType(Of Date)(g(rows, "TimeStamp"))
        ' Each "+" entry indents the entries up to its "-" entry by one more space, also when nested.
        For Each t As String In {"+open", "+inner", "step", "-inner", "-open"}
            Log(m_Pump, t)
        Next
        ' Texts begins at row 1, so Skip(rows) drops rows 1 to rows, the earlier entries plus
        ' "broken". With rows 3, rows 4 to 8 remain: the five new entries.
        Assert.Equal({"+open", " +inner", "  step", " -inner", "-open"}, Texts(g).Skip(rows))
        ' Ending the program with the monitor open opens it at the next start; the View item closes it.
        m_Run.Dispose()
        ' The constructor is not run again, so frmMonitor keeps what the ending run saved.
        m_Run = New ProgramRun
        Assert.True(ViewItem().Checked)
        View()
        Assert.False(ViewItem().Checked)
    End Sub

    <Fact> Public Sub SettingsDialogRefusesABadPatternAndItsFiltersAndRowLimitApplyToTheRecording()
        Dim mon As Form = View()
        ' act runs only for the first dialog, the settings dialog. The message box that refuses
        ' the pattern is the second, and Dialogs closes it.
        Dim shown As Integer = Dialogs(Sub() Click(mon, "btSettings"),
            Sub(f)
                Dim src As Control = Find(Of Control)(f, "regexRecSource")
                ' An unclosed group and set: OK must refuse it and leave the dialog open.
                src.Text = "(["
                Click(f, "btOK")
                Assert.True(f.Visible)
                ' Escape makes the caption match literally, and ^ keeps only sources that begin
                ' with the valve's caption.
                src.Text = "^" & System.Text.RegularExpressions.Regex.Escape(m_Valve.Caption)
                Find(Of Control)(f, "txtRecMaxLogLength").Text = "2"
                Click(f, "btOK")
            End Sub)
        ' The settings dialog and the message box that refuses the pattern.
        Assert.Equal(2, shown)
        Assert.Equal("^" & System.Text.RegularExpressions.Regex.Escape(m_Valve.Caption), PWUtil3.clsRegistry.GetSettingExt(REG, SEC, "RecRegExSource", ""))
        Dim g As C1FlexGrid = Grid(mon)
        ' Trace: the pump is dropped by the source pattern, "a" is kept, "debug" is dropped
        ' (RecMsgDebug 0), and "b" and "c" are kept. With the limit of 2 rows, "c" pushes out "a".
        Log(m_Pump, "other source")
        Log(m_Valve, "a")
        Log(m_Valve, "debug", PACTwareEnumLogTyp.ID_LOG_DEBUG)
        Log(m_Valve, "b", PACTwareEnumLogTyp.ID_LOG_COM)
        Log(m_Valve, "c", PACTwareEnumLogTyp.ID_LOG_TRACE, m_Pump)
        ' The third kept entry pushes the oldest out.
        Assert.Equal({"b", "c"}, Texts(g))
        Assert.Equal({"Komm-Ausgabe", "FDT-Aufruf"}, Texts(g, "MsgClass"))
        ' Row 2 holds "c", the only entry logged with a destination.
        Assert.Equal(m_Pump.Caption, g(2, "Destination"))
    End Sub

    <Fact> Public Sub LogSavedToAFileOpensAgainAndDisplayModeAndTimeSpanFilterIt()
        Dim mon As Form = View()
        Dim g As C1FlexGrid = Grid(mon)
        ' Clearing first puts the three entries at rows 1 to 3, so row 1 is "alpha, beta".
        Click(mon, "btClear")
        Log(m_Pump, "alpha, beta")
        Log(m_Valve, "gamma", PACTwareEnumLogTyp.ID_LOG_COM)
        Log(m_Pump, "delta", PACTwareEnumLogTyp.ID_LOG_TRACE, m_Valve)
        Dim stamp As Date = CDate(g(1, "TimeStamp"))
        ' A fresh name per run keeps runs from reading each other's files.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "pwmonitor" & Guid.NewGuid().ToString("N") & ".LOG")
        UseFile(mon, "comdlgSave", "btSave", file)
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Equal("EntryNr,Source,Destination,TimeStamp,MsgClass,MsgText", lines(0))
        ' The comma separates fields, so the comma inside the text is written as "."; the class
        ' gets a bracketed number.
        Assert.EndsWith("," & stamp.ToString("dd-MM-yyyy HH:mm:ss.fff") & ",Fehler[3],alpha. beta", lines(1))
        ' The header line plus one line per entry.
        Assert.Equal(4, lines.Length)
        ' Display mode hides the classes its filter leaves out, Clear empties only the grid, Open reads the file back.
        Click(mon, "btDispMode")
        Assert.Equal({"alpha, beta", "delta"}, Texts(g))
        Click(mon, "btClear")
        Assert.Equal(1, g.Rows.Count)
        UseFile(mon, "comdlgOpen", "btOpen", file)
        ' Open restores the three rows, but the text keeps the "." it was saved with.
        Assert.Equal(4, g.Rows.Count)
        ' Display mode is still on, so "gamma" stays hidden after the file is read back.
        Assert.Equal({"alpha. beta", "delta"}, Texts(g))
        ' Compared to the millisecond, the precision the file keeps.
        Assert.Equal({m_Pump.Caption, stamp.ToString("HH:mm:ss.fff"), m_Valve.Caption}, {CStr(g(1, "Source")), CDate(g(1, "TimeStamp")).ToString("HH:mm:ss.fff"), CStr(g(3, "Destination"))})
        ' A time span before the entries hides them all.
        Dialogs(Sub() Click(mon, "btSettings"), Sub(f)
                                                     Click(f, "chkDispTimeSpan")
                                                     For Each n As String In {"dtpDispStartDate", "dtpDispStartTime", "dtpDispEndDate", "dtpDispEndTime"}
                                                         ' Start and end both lie a day before the entries,
                                                         ' so none of them falls inside the span.
                                                         Find(Of DateTimePicker)(f, n).Value = stamp.AddDays(-1)
                                                     Next
                                                     Click(f, "btOK")
                                                 End Sub)
        Assert.Empty(Texts(g))
        IO.File.Delete(file)
    End Sub

    <Fact> Public Sub MessagePropertiesShowTheEntryAndFindTheNextByPattern()
        Dim g As C1FlexGrid = Grid(View())
        ' The index the next logged entry will get.
        Dim first As Integer = g.Rows.Count
        Log(m_Pump, "find me 1")
        Log(m_Pump, "other")
        Log(m_Pump, "find me 22")
        g.Rows(first).Selected = True
        Dim seen As New List(Of String)
        ' OnDoubleClick is protected, so it is invoked by reflection to open the properties dialog
        ' for the selected row.
        Dialogs(Sub() g.GetType().GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(g, {EventArgs.Empty}),
                Sub(f)
                    Dim txt As Control = Find(Of Control)(f, "txtMsgText")
                    seen.Add(txt.Text)
                    Click(f, "btExpand")
                    Find(Of Control)(f, "CtrlRegExEditor1").Text = "me :z$"
                    ' Searching from "find me 1", the pattern skips "other" and stops on "find me
                    ' 22". That is the last entry, so Next is then disabled.
                    Click(f, "btNext")
                    seen.Add(txt.Text)
                    seen.Add(Find(Of Button)(f, "btNext").Enabled.ToString())
                End Sub)
        Assert.Equal({"find me 1", "find me 22", "False"}, seen)
        ' The search also moves the grid's selection to the row it found.
        Assert.Equal(first + 2, g.Rows.Selected.Single().Index)
    End Sub

    <Fact> Public Sub ColumnLayoutIsKeptForTheNextWindow()
        Dim g As C1FlexGrid = Grid(View())
        ' The first context item toggles the Source column, which the settings show as visible.
        g.ContextMenu.MenuItems(0).PerformClick()
        g.Cols("Destination").Width = 123
        Assert.False(g.Cols("Source").Visible)
        ' Closing the window keeps the layout; the next View opens a new window.
        View()
        g = Grid(View())
        Assert.False(g.Cols("Source").Visible)
        Assert.False(g.ContextMenu.MenuItems(0).Checked)
        Assert.Equal(123, g.Cols("Destination").Width)
        View()
    End Sub
End Class
