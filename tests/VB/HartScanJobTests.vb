Imports PWID
Imports PWPO
Imports PWTests.ProgramRun

''' <summary>
''' The HART scan add-in (004) in the program as its start joins them: settings file of program/,
''' frame, kernel and every registered part; the planning engineer logs in through the login window.
''' The project holds the stand-in HART communication DTM (stubs/StandInHART) and its network.
''' </summary>
<Collection("Kernel")> Public Class HartScanJobTests
    Implements IDisposable

    Private Const CADDIN As String = "{1595CDAE-B828-438b-96C3-731627ED702D}"
    ''' <summary>The tree after a full scan of the stand-in network, each device with its best DTM.</summary>
    Private Shared ReadOnly CFULLTREE As String() = {"standinhartcomm HART", " [0] COM1", "  <0> standinhartpressure", "  <1> standinharttemp2", " [1] COM2", "  <2> LT-300", "  <3> FT-400"}
    Private ReadOnly m_Run As New ProgramRun
    Private ReadOnly m_UI As clsUIKernel = m_Run.UI
    Private ReadOnly m_Addin As IPACTwareAddinKernel

    Public Sub New()
        ' The scan's options are the user's (a test may have left automatic scanning on).
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoStartScan", "False")
        m_Addin = m_Run.Addin(CADDIN)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
    End Sub

    ''' <summary>Adds the stand-in HART communication DTM at the project's root.</summary>
    Private Sub AddCommDtm()
        m_Run.AddNode("standinhartcomm")
    End Sub

    ''' <summary>Opens the window from the Extras menu; gives the window.</summary>
    Private Function OpenScan() As Form
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "Hart Advanced Scan")
        Return CType(m_UI.Item(m_UI.Count), Form)
    End Function

    ''' <summary>Sets the window's options (check boxes by name) as a user clicks them.</summary>
    Private Shared Sub Options(ByVal wnd As Form, ByVal ParamArray checked As String())
        For Each name As String In {"chkAutoScan", "chkConnectBefore", "chkConnectAfter", "chkUpload", "chkAddFound", "chkCloseWindow", "chkMinimize", "chkSaveAs", "chkAdditionalScan"}
            Dim box As CheckBox = Find(Of CheckBox)(wnd, name)
            If box.Checked <> checked.Contains(name) Then Click(wnd, name)
        Next
    End Sub

    ''' <summary>Clicks Start (or Apply) and waits until the scan (and what the options add to it) has ended.</summary>
    Private Shared Sub Scan(ByVal wnd As Form, Optional ByVal button As String = "btnStart")
        ' Start is disabled while the scan runs and enabled again at its end.
        Dim changes As Integer = 0
        Dim count As EventHandler = Sub() changes += 1
        AddHandler Find(Of Button)(wnd, "btnStart").EnabledChanged, count
        Click(wnd, button)
        Pump(Function() changes >= 2)
        RemoveHandler Find(Of Button)(wnd, "btnStart").EnabledChanged, count
        Pump()
    End Sub

    ''' <summary>The tree's nodes below the project, one line each, children indented.</summary>
    Private Shared Function Tree(ByVal wnd As Form) As String()
        Dim all As New List(Of String)
        Dim walk As Action(Of TreeNodeCollection, String) = Nothing
        walk = Sub(nodes, indent)
                   For Each n As TreeNode In nodes
                       all.Add(indent & n.Text)
                       walk(n.Nodes, indent & " ")
                   Next
               End Sub
        walk(Find(Of TreeView)(wnd, "trTopology").Nodes(0).Nodes, "")
        Return all.ToArray()
    End Function

    ''' <summary>The tree node of the device with the tag.</summary>
    Private Shared Function Device(ByVal wnd As Form, ByVal tag As String) As TreeNode
        Dim found As TreeNode = Nothing
        Dim walk As Action(Of TreeNodeCollection) = Nothing
        walk = Sub(nodes)
                   For Each n As TreeNode In nodes
                       If TypeOf n.Tag Is PWHARTScan.clsDevice AndAlso CType(n.Tag, PWHARTScan.clsDevice).FdtScan_Tag = tag Then found = n
                       walk(n.Nodes)
                   Next
               End Sub
        walk(Find(Of TreeView)(wnd, "trTopology").Nodes)
        Return found
    End Function

    Private Shared Function Quality(ByVal wnd As Form, ByVal tag As String) As PWHARTScan.enumMatchingQuality
        Return CType(Device(wnd, tag).Tag, PWHARTScan.clsDevice).MatchingQuality
    End Function

    <Fact> Public Sub ExtrasMenuOpensTheWindowAndAFullScanMatchesEachDevice()
        AddCommDtm()
        Dim wnd As Form = OpenScan()
        Assert.Equal({"standinhartcomm HART"}, Tree(wnd))
        Assert.Contains("HART Scan", Find(Of TextBox)(wnd, "txtAboutText").Text)
        Options(wnd, "chkConnectBefore")
        Scan(wnd)
        Assert.Equal(CFULLTREE, Tree(wnd))
        Assert.Equal(PWHARTScan.enumMatchingQuality.Best, Quality(wnd, "PT-100"))
        Assert.Equal(PWHARTScan.enumMatchingQuality.BestByDevRevLev, Quality(wnd, "TT-200"))
        Assert.Equal(PWHARTScan.enumMatchingQuality.Poor, Quality(wnd, "LT-300"))
        Assert.Equal(PWHARTScan.enumMatchingQuality.NoFound, Quality(wnd, "FT-400"))
    End Sub

    ''' <summary>The project's nodes as "parent's catalogue name > catalogue name online state" lines.</summary>
    Private Function ProjectNodes() As String()
        Dim nodes As IPACTwareProjectNodeCollection = m_Run.Kernel.Project.Collection
        Return Enumerable.Range(1, nodes.Count).Select(Function(i) nodes.Item(i)) _
            .Select(Function(n) If(n.Parents.Count = 0, "", n.Parents.Item(1).CatalogueObject.Name & " > ") & n.CatalogueObject.Name & " " & n.OnlineState.ToString()).ToArray()
    End Function

    <Fact> Public Sub AnotherDtmIsChosenMatchedAgainAndApplyAddsTheDevices()
        AddCommDtm()
        Dim wnd As Form = OpenScan()
        Options(wnd, "chkConnectBefore")
        Scan(wnd)
        Find(Of TreeView)(wnd, "trTopology").SelectedNode = Device(wnd, "TT-200")
        Dim tt As PWHARTScan.clsDevice = CType(Device(wnd, "TT-200").Tag, PWHARTScan.clsDevice)
        Find(Of ComboBox)(wnd, "cbxDTMs").SelectedItem = tt.RelatedDTMs.Cast(Of PWHARTScan.clsDtm).Single(Function(d) d.Name = "standinharttemp1")
        Assert.Equal(PWHARTScan.enumMatchingQuality.Best, tt.MatchingQuality)
        Assert.Equal("<1> standinharttemp1", Device(wnd, "TT-200").Text)
        Click(wnd, "btnMatch")
        Assert.Equal(PWHARTScan.enumMatchingQuality.BestByDevRevLev, tt.MatchingQuality)
        Assert.Equal("standinharttemp2", CType(tt.MostCorrectDTM, PWHARTScan.clsDtm).Name)
        ' Some devices have no match: the add-in asks before it applies.
        Answer("Yes")
        Scan(wnd, "btnApply")
        Assert.Equal({"standinhartchannel > standinhartpressure ID_OSTATE_NOCONNECTION", "standinhartchannel > standinharttemp2 ID_OSTATE_NOCONNECTION"}, ProjectNodes().Skip(3))
    End Sub

    <Fact> Public Sub FullScanWithTheOptionsSetAddsConnectsUploadsAndSaves()
        AddCommDtm()
        Dim wnd As Form = OpenScan()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "hart" & Guid.NewGuid().ToString("N") & ".PW3")
        Options(wnd, "chkAutoScan", "chkAddFound", "chkConnectAfter", "chkUpload", "chkSaveAs")
        Find(Of TextBox)(wnd, "txtProjectName").Text = file
        Scan(wnd)
        Assert.Equal({"standinhartchannel > standinhartpressure ID_OSTATE_CONNECTEDONLINE", "standinhartchannel > standinharttemp2 ID_OSTATE_CONNECTEDONLINE"}, ProjectNodes().Skip(3))
        Assert.True(IO.File.Exists(file))
        ' The upload gives each device its own tag and keeps the address the scan wrote, also in the saved project.
        Dim devices As Func(Of String()) = Function() Enumerable.Range(4, 2).Select(Function(i) CType(m_Run.Kernel.Project.Collection.Item(i).ObjectPointer, PACTwareDTM.PACTwareConfigDTM).Parameter) _
            .Select(Function(p) $"{p.Item("TAGNAME").value} {p.Item("ADDRESS").value}").ToArray()
        Assert.Equal({"PT-100 0", "TT-200 1"}, devices())
        ' The frame takes input again once the connect progress windows are gone.
        Assert.True(m_Run.Main.Enabled)
        Assert.True(CType(m_Run.Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        Pump()
        IO.File.Delete(file)
        Assert.Equal({"PT-100 0", "TT-200 1"}, devices())
    End Sub

    <Fact> Public Sub ASecondHartScanFromTheExtrasMenuShowsTheOpenWindowAndItsScanWorks()
        AddCommDtm()
        Dim wnd As Form = OpenScan()
        Dim count As Integer = m_UI.Count
        Assert.Same(wnd, OpenScan())
        Assert.Equal(count, m_UI.Count)
        Options(wnd, "chkConnectBefore")
        Scan(wnd)
        Assert.Equal(CFULLTREE, Tree(wnd))
    End Sub

    <Fact> Public Sub DownloadOfAChannelInTheUpDownloadManagerConnectsAndEndsWithAResult()
        AddCommDtm()
        ' The second channel (its tag BUS1) with a device; the communication DTM stays offline.
        Dim channel As IPACTwareProjectNode = m_Run.Kernel.Project.Collection.Item(3)
        Dim device As IPACTwareProjectNode = m_Run.AddNode("standinhartpressure", channel)
        m_Run.Kernel.SelectedProjectNode = channel
        Dim states As String() = Nothing
        ' The manager is the add-in's own dialog.
        Dialogs(Sub() m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Up-/Download-Manager"),
                Sub(f)
                    Dim g As Object = Find(Of Control)(f, "fgTree")
                    ' The first row is the channel the menu was opened for.
                    g.Item(1, 1) = True
                    Click(f, "bDownload")
                    Pump(Function() CStr(g.Item(1, 5)) <> "Active")
                    states = Enumerable.Range(1, CInt(g.Rows.Count) - 1).Select(Function(r) CStr(g.Item(r, "NAME")) & " " & CStr(g.Item(r, 5))).ToArray()
                    Click(f, "bClose")
                End Sub)
        Assert.Equal({"BUS1 Success", "TAG1 "}, states)
        ' No network device answers at the device's address (1) on COM2: its connect is refused and told.
        m_Run.Kernel.SelectedProjectNode = device
        Dim told As String = Nothing
        Dialogs(Sub() m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Connect"), Sub(box) told = MessageText(box))
        Assert.Contains("no device answers at address 1", told)
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, device.OnlineState)
    End Sub

    <Fact> Public Sub AReopenedProjectShowsBothChannelsOfTheCommunicationDtm()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "hart" & Guid.NewGuid().ToString("N") & ".PW3")
        AddCommDtm()
        FileName(file)
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_FILE, "Save as...")
        FileName(file)
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_FILE, "Open...")
        IO.File.Delete(file)
        Dim nodes As IPACTwareProjectNodeCollection = m_Run.Kernel.Project.Collection
        Assert.Equal({"standinhartcomm HART", "COM1", "COM2"}, Enumerable.Range(1, nodes.Count).Select(Function(i) nodes.Item(i).Caption))
        Dim wnd As Form = OpenScan()
        Options(wnd, "chkConnectBefore")
        Scan(wnd)
        Assert.Equal(CFULLTREE, Tree(wnd))
    End Sub

    <Fact> Public Sub StopAndCancelEndTheScanAndAMuteDeviceIsCountedInTheLog()
        AddCommDtm()
        Dim wnd As Form = OpenScan()
        Options(wnd, "chkConnectBefore")
        ' Stopped while the communication DTM connects.
        m_Run.OnProgress = Sub(p)
                               Click(wnd, "btnStop")
                               Click(wnd, "btnCancel")
                           End Sub
        Scan(wnd)
        Assert.Equal({"standinhartcomm HART", " [0] COM1", " [1] COM2"}, Tree(wnd))
        Dim mute As StandInHART.HartDevice = StandInHART.Network.Channels("COM2")(1)
        mute.Mute = True
        Try
            Scan(wnd)
        Finally
            mute.Mute = False
        End Try
        Assert.Equal(7, Tree(wnd).Length)
        Dim log As TabPage = Find(Of TabPage)(wnd, "tabLog")
        Assert.Equal("Log (1)", log.Text)
        Assert.Contains("Address <3>", Find(Of RichTextBox)(wnd, "rtfLog").Text)
        CType(log.Parent, TabControl).SelectedTab = log
        Click(wnd, "btnClearLog")
        Assert.Equal("Log", log.Text)
    End Sub

    <Fact> Public Sub ScanOptionsAreKeptWithTheProject()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "hart" & Guid.NewGuid().ToString("N") & ".PW3")
        Dim wnd As Form = OpenScan()
        Options(wnd, "chkConnectBefore", "chkAddFound", "chkConnectAfter", "chkUpload")
        Assert.True(CType(m_Run.Kernel, IPACTwareAction).SaveProject(file))
        Options(wnd, "chkConnectBefore")
        Assert.True(CType(m_Run.Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        Pump()
        Assert.Equal({True, True, True, False}, {"chkAddFound", "chkConnectAfter", "chkUpload", "chkAutoScan"}.Select(Function(n) Find(Of CheckBox)(wnd, n).Checked))
        IO.File.Delete(file)
    End Sub

End Class
