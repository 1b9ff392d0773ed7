Imports System.Reflection
Imports PWID
Imports C1.Win.C1FlexGrid

''' <summary>The kernel's log on a kernel fake: entries are kept and announced to the log's sinks.</summary>
Public Class FakeLog
    Public ReadOnly Kernel As Fake
    Public ReadOnly Items As New List(Of IPACTwareLogDescriptor)
    Public ReadOnly Sinks As New List(Of IPACTwareLogEvents)

    Public Sub New(ParamArray types As Type())
        Kernel = New Fake(types)
        Kernel.On("IPACTwareLog.AddEventSink", Function(a) AddSink(a(0))) _
          .On("IPACTwareLog.RemoveEventSink", Function(a) Sinks.Remove(CType(a(0), IPACTwareLogEvents))) _
          .On("get_LogCount", Function(a) Items.Count) _
          .On("get_LogItem", Function(a) If(TypeOf a(0) Is String, Items.FirstOrDefault(Function(d) d.Id = CStr(a(0))), Items(CInt(a(0)) - 1))) _
          .On("IPACTwareLog.Add", Function(a) Log(a(0), Nothing, CType(a(1), PACTwareEnumLogTyp), CStr(a(2)))) _
          .On("IPACTwareLog.Clear", Function(a) Clear())
    End Sub
    Private Function AddSink(s As Object) As Boolean
        Sinks.Add(CType(s, IPACTwareLogEvents))
        Return True
    End Function
    Private Function Clear() As Object
        Items.Clear()
        For Each s In Sinks.ToList() : s.OnClear() : Next
        Return Nothing
    End Function
    Public Function Log(src As Object, dest As Object, typ As PACTwareEnumLogTyp, text As String) As Object
        Dim id = "L" & (Items.Count + 1)
        Dim types = If(dest Is Nothing, {GetType(IPACTwareLogDescriptor)}, {GetType(IPACTwareLogDescriptor), GetType(IPACTwareLogDescriptor3)})
        Items.Add(CType(New Fake(types).Val("get_Id", id).Val("get_Source", src).Val("get_Destination", dest).Val("get_Typ", typ) _
                        .Val("get_Description", text).Val("get_TimeStamp", Date.Now).Obj, IPACTwareLogDescriptor))
        For Each s In Sinks.ToList() : s.OnAdd(id) : Next
        Return Nothing
    End Function
    Public Sub Err(src As String, text As String, Optional typ As PACTwareEnumLogTyp = PACTwareEnumLogTyp.ID_LOG_ERROR)
        Log(LogHost.Source(src, src), Nothing, typ, text)
    End Sub
End Class

''' <summary>
''' Stands in for the frame around the trace monitor: the UI kernel shows the control the add-in names in
''' a shown form and unloads it again. The monitor's settings live under REG\SEC.
''' </summary>
Public Class LogHost
    Inherits FakeLog
    Public ReadOnly Windows As New Dictionary(Of String, Object)
    Public ReadOnly Shown As New Dictionary(Of String, Control)
    Public ReadOnly Addin As New PWMonitor.clsAddin
    Private m_Count As Integer
    Public Const REG As String = "Software\PACTware\PACTware 3.5\"
    Public Const SEC As String = "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"

    Public Sub New(ParamArray settings As String())
        MyBase.New(GetType(IPACTwareKernel), GetType(IPACTwareErrorHandler), GetType(IPACTwareLog))
        Reset(settings)
        Dim ui As New Fake(GetType(IPACTwareUIKernel), GetType(IPACTwareWindowCollection))
        ui.Val("PACTwareKernel", Kernel.Obj).Val("get_Language", 1031) _
          .On("ShowWindow", Function(a) Show(a(0), CType(a(1), PACTwareEnumUserinterfaceType), CStr(a(2)))) _
          .On("IPACTwareWindowCollection.Item", Function(a) Windows(CStr(a(0))))
        Assert.True(Addin.Initialise(CType(ui.Obj, IPACTwareUIKernel)))
        Addin.OnInitialisedFinished()
    End Sub
    Public Shared Function Source(id As String, name As String) As Object
        Return New Fake(GetType(IPACTwareDescriptor), GetType(IPACTwareInfomation)).Val("get_id", id).Val("get_Name", name).Obj
    End Function
    Public Sub Err(src As String, text As String, Optional typ As PACTwareEnumLogTyp = PACTwareEnumLogTyp.ID_LOG_ERROR)
        Log(Source(src, src), Nothing, typ, text)
    End Sub

    ''' <summary>What the frame does for ShowWindow: the named control in a shown form, with a window whose Unload closes it.</summary>
    Private Function Show(src As Object, typ As PACTwareEnumUserinterfaceType, typinfo As String) As String
        Dim progid = CType(src, IPACTwareControlInformation).GetUserInterfaceProgId(typ, typinfo)
        If progid = "" Then Return ""
        Dim ctrl = CType(Activator.CreateInstance(src.GetType().Assembly.GetType("PWMonitor." & progid)), Control)
        Dim frm As New Form
        frm.Controls.Add(ctrl)
        frm.Show()
        m_Count += 1
        Dim id = "W" & m_Count
        Shown(id) = ctrl
        Windows(id) = New Fake(GetType(IPACTwareWindow), GetType(IPACTwareControlEvents)).Val("get_id", id) _
            .On("Unload", Function(a) CloseWindow(id, ctrl, frm)).Obj
        Assert.True(CType(ctrl, IPACTwareControl).Initialise(CType(Windows(id), IPACTwareControlEvents), CType(src, IPACTwareDescriptor), typ, typinfo))
        Return id
    End Function
    Private Function CloseWindow(id As String, ctrl As Control, frm As Form) As Boolean
        Windows.Remove(id)
        CType(ctrl, IPACTwareControl).Unload()
        frm.Dispose()
        Return True
    End Function

    Public Function ViewItem() As IPACTwareMenuItem
        Return Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing).Item(1)
    End Function
    ''' <summary>Clicks the View item as the frame does; gives the monitor control when one opened.</summary>
    Public Function View() As Control
        Dim item = ViewItem()
        Dim id = Show(Addin, item.UiTyp, item.UiTypInfo)
        If id = "" Then Addin.StartApplication(item.UiTyp, item.UiTypInfo) : Return Nothing
        Return Shown(id)
    End Function

    ''' <summary>Monitor settings as the tests expect them unless a test says otherwise.</summary>
    Public Shared Sub Reset(ParamArray kv As String())
        Dim d As New Dictionary(Of String, String) From {
            {"frmMonitor", "0"}, {"RecRegExSource", ""}, {"RecRegExDestination", ""}, {"RecRegExMsgText", ""}, {"RecMsgDebug", "0"},
            {"RecMsgTrace", "0"}, {"RecMsgError", "1"}, {"RecMsgFDTCall", "1"}, {"RecMsgCom", "1"}, {"RecMaxLogLen", "100"},
            {"DispRegExSource", ""}, {"DispRegExDest", ""}, {"DispRegExMsgText", ""}, {"DispMsgDebug", "0"}, {"DispMsgTrace", "0"},
            {"DispMsgError", "1"}, {"DispMsgFDTCall", "1"}, {"DispMsgCom", "0"}, {"DispFilterTimeStamp", "0"},
            {"ColumnSourceVisible", "1"}, {"ColumnSourceIndex", "1"}, {"ColumnDestinationWidth", "90"}}
        For i = 0 To kv.Length - 1 Step 2 : d(kv(i)) = kv(i + 1) : Next
        For Each p In d : PWUtil3.clsRegistry.SaveSettingExt(REG, SEC, p.Key, p.Value) : Next
    End Sub

    Public Shared Function Find(Of T As Control)(c As Control, name As String) As T
        Return CType(c.Controls.Find(name, True)(0), T)
    End Function
    Public Shared Function Grid(mon As Control) As C1FlexGrid
        Return LogHost.Find(Of C1FlexGrid)(mon, "flxComm")
    End Function
    Public Shared Function Texts(g As C1FlexGrid, Optional col As String = "MsgText") As String()
        Return Enumerable.Range(1, g.Rows.Count - 1).Where(Function(r) g.Rows(r).Visible).Select(Function(r) CStr(g(r, col))).ToArray()
    End Function

    ''' <summary>Clicks a monitor button whose modal dialog gets work; the dialog is closed afterwards if still open.</summary>
    Public Sub WithDialog(mon As Control, button As String, work As Action(Of Form))
        WithModal(Sub() LogHost.Find(Of Button)(mon, button).PerformClick(), work)
    End Sub
    Public Sub WithModal(open As Action, work As Action(Of Form))
        Dim done = False
        Dim t As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.Visible)
                               If f Is Nothing Then Return
                               t.Stop()
                               done = True
                               work(f)
                               If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                           End Sub
        t.Start()
        open()
        t.Stop()
        Assert.True(done)
    End Sub

    ''' <summary>Types a file name into the monitor's open/save dialog (the managed file dialog) and confirms.</summary>
    Public Sub UseFile(mon As Control, dialog As String, button As String, path As String)
        Dim dlg = GetType(PWMonitor.ctrlMonitor).GetProperty(dialog, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(mon)
        Dim f = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg)
        WithDialog(mon, button, Sub(frm)
                                    CType(f("fileNameComboBox"), ComboBox).Text = path
                                    CType(f("openSaveButton"), Button).PerformClick()
                                End Sub)
    End Sub
End Class

''' <summary>The monitor's tests run alone: their windows and dialogs must not meet other tests' message loops.</summary>
<CollectionDefinition("Monitor", DisableParallelization:=True)> Public Class MonitorCollection
End Class

<Collection("Monitor")> Public Class PWMonitorTests

    ''' <summary>Starts the frame on a kernel fake, as the program does; gives the frame and the monitor add-in.</summary>
    Private Shared Function StartFrame(log As FakeLog, ByRef addin As PWMonitor.clsAddin) As PWPO.clsUIKernel
        PWPO.modMain.ApplySettings(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, PWPO.modMain.CSETTINGSFILE), AppDomain.CurrentDomain.BaseDirectory)
        log.Kernel.Val("Initialise", True).Val("NewProject", True)
        Dim frame As New PWPO.clsUIKernel(New PWPO.frmMain)
        Assert.True(frame.Start(CType(log.Kernel.Obj, IPACTwareKernelInt)))
        addin = frame.Addins.OfType(Of PWMonitor.clsAddin).Single()
        Return frame
    End Function
    Private Shared Function ViewItem(addin As PWMonitor.clsAddin) As IPACTwareMenuItem
        Return addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing).Item(1)
    End Function

    <Fact> Public Sub ViewToggleFromTheFrameRecordsLiveAndOpenStateRestored()
        LogHost.Reset()
        Dim types = {GetType(IPACTwareKernelInt), GetType(IPACTwareKernel), GetType(IPACTwareErrorHandler), GetType(IPACTwareLog), GetType(IPACTwareAction)}
        Dim log As New FakeLog(types)
        Dim addin As PWMonitor.clsAddin = Nothing
        Dim frame = StartFrame(log, addin)
        Assert.False(ViewItem(addin).Checked)
        Dim g = LogHost.Grid(CType(frame.Item(frame.MenuClick(addin, ViewItem(addin))), Form))
        Assert.True(ViewItem(addin).Checked)
        log.Err("Pump", "broken")
        Assert.Equal(2, g.Rows.Count)
        Assert.Equal({"1", "Pump", "", "Fehler", "broken"}, {"EntryNr", "Source", "Destination", "MsgClass", "MsgText"}.Select(Function(c) CStr(g(1, c))))
        Assert.IsType(Of Date)(g(1, "TimeStamp"))
        ' Ending the program with the monitor open reopens it at the next start; the View item closes it.
        Assert.True(frame.ExitProgram())
        frame = StartFrame(New FakeLog(types), addin)
        Assert.True(ViewItem(addin).Checked)
        frame.MenuClick(addin, ViewItem(addin))
        Assert.False(ViewItem(addin).Checked)
        frame.ExitProgram()
    End Sub

    <Fact> Public Sub RecordingAppliesSourceTextAndClassFiltersAndRowLimit()
        Dim m As New LogHost("RecRegExSource", "^P", "RecRegExMsgText", "<ok", "RecMaxLogLen", "2")
        Dim g = LogHost.Grid(m.View())
        m.Err("Pump", "ok one")
        m.Err("Valve", "ok two")
        m.Err("Pump", "ok three", PACTwareEnumLogTyp.ID_LOG_DEBUG)
        m.Err("Pump", "notok")
        m.Err("Pump", "ok four", PACTwareEnumLogTyp.ID_LOG_COM)
        m.Log(LogHost.Source("P", "Pump"), LogHost.Source("T", "Dtm"), PACTwareEnumLogTyp.ID_LOG_TRACE, "ok five")
        ' The third kept entry pushes the oldest out.
        Assert.Equal({"ok four", "ok five"}, LogHost.Texts(g))
        Assert.Equal({"Komm-Ausgabe", "FDT-Aufruf"}, LogHost.Texts(g, "MsgClass"))
        Assert.Equal("Dtm", g(2, "Destination"))
    End Sub

    <Fact> Public Sub SettingsDialogRefusesBadPatternSavesAndApplies()
        Dim m As New LogHost
        Dim mon = m.View()
        m.WithDialog(mon, "btSettings", Sub(frm)
                               Dim src = LogHost.Find(Of Control)(frm, "regexRecSource")
                               src.Text = "(["
                               LogHost.Find(Of Button)(frm, "btOK").PerformClick()
                               Assert.True(frm.Visible)
                               src.Text = "^Pu"
                               LogHost.Find(Of Control)(frm, "txtRecMaxLogLength").Text = "1"
                               LogHost.Find(Of Button)(frm, "btOK").PerformClick()
                           End Sub)
        Assert.Equal("^Pu", PWUtil3.clsRegistry.GetSettingExt(LogHost.REG, LogHost.SEC, "RecRegExSource", ""))
        m.Err("Valve", "dropped")
        m.Err("Pump", "a")
        m.Err("Pump", "b")
        Assert.Equal({"b"}, LogHost.Texts(LogHost.Grid(mon)))
    End Sub

    <Fact> Public Sub DisplayModeFiltersTimeSpanAndLogFileRoundTrip()
        Dim m As New LogHost
        Dim mon = m.View()
        Dim g = LogHost.Grid(mon)
        m.Log(New Fake(GetType(IPACTwareDescriptor), GetType(IPACTwareInfomation)).Val("get_Name", "Pump").Val("get_typ", PACTwareEnumObjectTyp.ID_PWADDIN).Obj,
              Nothing, PACTwareEnumLogTyp.ID_LOG_ERROR, "alpha, beta")
        m.Err("Valve", "gamma", PACTwareEnumLogTyp.ID_LOG_COM)
        m.Log(LogHost.Source("P", "Pump"), LogHost.Source("T", "Dtm"), PACTwareEnumLogTyp.ID_LOG_TRACE, "delta")
        Dim stamp = CDate(g(1, "TimeStamp"))
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "pwmonitor_test.LOG")
        IO.File.Delete(file)
        m.UseFile(mon, "comdlgSave", "btSave", file)
        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal("EntryNr,Source,Destination,TimeStamp,MsgClass,MsgText", lines(0))
        Assert.Equal("1,Pump[5],," & stamp.ToString("dd-MM-yyyy HH:mm:ss.fff") & ",Fehler[3],alpha. beta", lines(1))
        Assert.Equal(4, lines.Length)
        ' Display mode hides the classes its filter leaves out, Clear empties only the grid, Open reads the file back.
        LogHost.Find(Of Button)(mon, "btDispMode").PerformClick()
        Assert.Equal({"alpha, beta", "delta"}, LogHost.Texts(g))
        Dim logged = m.Items.Count
        LogHost.Find(Of Button)(mon, "btClear").PerformClick()
        Assert.Equal(1, g.Rows.Count)
        Assert.Equal(logged, m.Items.Count)
        m.UseFile(mon, "comdlgOpen", "btOpen", file)
        Assert.Equal(4, g.Rows.Count)
        Assert.Equal({"alpha. beta", "delta"}, LogHost.Texts(g))
        Assert.Equal({"Pump", "5", stamp.ToString("HH:mm:ss.fff"), "3"}, {g(1, "Source"), CInt(g.GetUserData(1, "Source")).ToString(), CDate(g(1, "TimeStamp")).ToString("HH:mm:ss.fff"), CInt(g.GetUserData(1, "MsgClass")).ToString()})
        Assert.Equal("Dtm", g(3, "Destination"))
        ' A time span before the entries hides them all.
        m.WithDialog(mon, "btSettings", Sub(frm)
                               LogHost.Find(Of CheckBox)(frm, "chkDispTimeSpan").Checked = True
                               For Each n In {"dtpDispStartDate", "dtpDispStartTime", "dtpDispEndDate", "dtpDispEndTime"}
                                   LogHost.Find(Of DateTimePicker)(frm, n).Value = stamp.AddDays(-1)
                               Next
                               LogHost.Find(Of Button)(frm, "btOK").PerformClick()
                           End Sub)
        Assert.Empty(LogHost.Texts(g))
    End Sub

    <Fact> Public Sub MessagePropertiesShowEntryAndFindNextByPattern()
        Dim m As New LogHost
        Dim g = LogHost.Grid(m.View())
        m.Err("Pump", "find me 1")
        m.Err("Pump", "other")
        m.Err("Pump", "find me 22")
        g.Rows(1).Selected = True
        Dim seen As New List(Of String)
        m.WithModal(Sub() g.GetType().GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(g, {EventArgs.Empty}), Sub(frm)
                               Dim txt = LogHost.Find(Of Control)(frm, "txtMsgText")
                               seen.Add(txt.Text)
                               LogHost.Find(Of Button)(frm, "btExpand").PerformClick()
                               LogHost.Find(Of Control)(frm, "CtrlRegExEditor1").Text = "me :z$"
                               LogHost.Find(Of Button)(frm, "btNext").PerformClick()
                               seen.Add(txt.Text)
                               seen.Add(LogHost.Find(Of Button)(frm, "btNext").Enabled.ToString())
                           End Sub)
        Assert.Equal({"find me 1", "find me 22", "False"}, seen)
        Assert.Equal(3, g.Rows.Selected.Single().Index)
    End Sub

    <Fact> Public Sub ColumnLayoutSavedInRegistryAndRestored()
        Dim m As New LogHost
        Dim g = LogHost.Grid(m.View())
        g.ContextMenu.MenuItems(0).PerformClick()
        g.Cols("Destination").Width = 123
        Assert.False(g.Cols("Source").Visible)
        m.View()
        Assert.Equal("0", PWUtil3.clsRegistry.GetSettingExt(LogHost.REG, LogHost.SEC, "ColumnSourceVisible", ""))
        g = LogHost.Grid(m.View())
        Assert.False(g.Cols("Source").Visible)
        Assert.False(g.ContextMenu.MenuItems(0).Checked)
        Assert.Equal(123, g.Cols("Destination").Width)
    End Sub
End Class
