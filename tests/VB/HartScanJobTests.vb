Imports Microsoft.Win32
Imports PWID
Imports PWPO

''' <summary>
''' The HART scan add-in (004) in the program as its start joins them: settings file of program/,
''' frame, kernel and every registered part; the planning engineer logs in through the login window.
''' The project holds the stand-in HART communication DTM (stubs/StandInHART) and its network.
''' </summary>
<Collection("Kernel")> Public Class HartScanJobTests
    Implements IDisposable, IPACTwareUIKernelEvents

    Private Const CADDIN As String = "{1595CDAE-B828-438b-96C3-731627ED702D}"
    Private ReadOnly m_UI As clsUIKernel
    Private ReadOnly m_Addin As IPACTwareAddinKernel
    ''' <summary>What a modal window does once shown (then it is closed).</summary>
    Private m_OnModal As Action(Of Form)
    ''' <summary>What happens once the next progress window is shown.</summary>
    Private m_OnProgress As Action
    Private ReadOnly m_Passwords As String()

    Public Sub New()
        Dim program As String = ApplyProgramSettings()
        Dim main As New frmMain
        m_UI = New clsUIKernel(main)
        main.UIKernel = m_UI
        ' The add-in reads its texts beside its assembly, which xunit runs from a copy.
        IO.File.Copy(IO.Path.Combine(program, "Localization.xml"), IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PWHARTScan.clsAddin).Assembly.Location), "Localization.xml"), True)
        ' The login window asks (no administrator); the planning engineer's password is empty.
        m_Passwords = {Password(4), Password(3)}
        Password(4, "")
        Password(3, CEMPTYPASSWORD)
        ' The login window: planning engineer, empty password.
        m_OnModal = Sub(f)
                        Dim login As PWUA.ctrlUserLogin = f.Controls.Find("cmbUser", True)(0).Parent
                        login.cmbUser.SelectedIndex = 3
                        CType(f.Controls.Find("btOk", True)(0), Button).PerformClick()
                    End Sub
        ' The scan's options are the user's (a test may have left automatic scanning on).
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.0\", "HartScanSettings", "Config_AutoStartScan", "False")
        m_UI.AddEventSink(Me)
        Assert.True(m_UI.Start(New PWBO.clsPWBO))
        main.Show()
        m_Addin = m_UI.Addins.Single(Function(a) CType(a, IPACTwareDescriptor).id = CADDIN)
        Assert.True(CType(Kernel, IPACTwareAction).ScanDeviceCatalogue())
        Pump()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CType(Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO)
        m_UI.ExitProgram()
        Password(4, m_Passwords(0))
        Password(3, m_Passwords(1))
    End Sub

    Private ReadOnly Property Kernel As IPACTwareKernel
        Get
            Return m_UI.PACTwareKernel()
        End Get
    End Property

    ''' <summary>Runs the message loop until done (at most 20 s); without done, a short while.</summary>
    Private Shared Sub Pump(Optional ByVal done As Func(Of Boolean) = Nothing)
        Dim stopAt As Date = Date.Now.AddSeconds(If(done Is Nothing, 0.2, 20))
        Do Until (done IsNot Nothing AndAlso done()) OrElse Date.Now > stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>Adds the stand-in HART communication DTM at the project's root.</summary>
    Private Sub AddCommDtm()
        Assert.True(Kernel.Project.AddProjectNode("", "", CType(CatalogueEntry(Kernel, "standinhartcomm"), IPACTwareDescriptor).id, Guid.NewGuid().ToString()))
    End Sub

    ''' <summary>Opens the window from the Extras menu as the frame does; gives the window.</summary>
    Private Function OpenScan() As Form
        ' As in the program, answers come back through the window thread's message loop (xunit's
        ' context would run them on other threads).
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim item As IPACTwareMenuItem = m_Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, Nothing).Item(1)
        Assert.Equal("&Hart Advanced Scan", item.Caption)
        Dim wnd As Form = CType(m_UI.Item(m_UI.MenuClick(m_Addin, item)), Form)
        Pump()
        Return wnd
    End Function

    Private Shared Function Find(Of T As Control)(ByVal wnd As Form, ByVal name As String) As T
        Return CType(wnd.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Clicks the button or check box as a user does (whether or not its panel is shown).</summary>
    Private Shared Sub Click(ByVal wnd As Form, ByVal name As String)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Find(Of Control)(wnd, name), {EventArgs.Empty})
    End Sub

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
        Assert.Equal({"standinhartcomm HART", " [0] COM1", "  <0> standinhartpressure", "  <1> standinharttemp2", " [1] COM2", "  <2> LT-300", "  <3> FT-400"}, Tree(wnd))
        Assert.Equal(PWHARTScan.enumMatchingQuality.Best, Quality(wnd, "PT-100"))
        Assert.Equal(PWHARTScan.enumMatchingQuality.BestByDevRevLev, Quality(wnd, "TT-200"))
        Assert.Equal(PWHARTScan.enumMatchingQuality.Poor, Quality(wnd, "LT-300"))
        Assert.Equal(PWHARTScan.enumMatchingQuality.NoFound, Quality(wnd, "FT-400"))
    End Sub

    ''' <summary>The project's nodes as "parent's catalogue name > catalogue name online state" lines.</summary>
    Private Function ProjectNodes() As String()
        Dim nodes As IPACTwareProjectNodeCollection = Kernel.Project.Collection
        Return Enumerable.Range(1, nodes.Count).Select(Function(i) nodes.Item(i)) _
            .Select(Function(n) If(n.Parents.Count = 0, "", n.Parents.Item(1).CatalogueObject.Name & " > ") & n.CatalogueObject.Name & " " & n.OnlineState.ToString()).ToArray()
    End Function

    ''' <summary>Answers the next message box with the button captioned text.</summary>
    Private Shared Sub Answer(ByVal text As String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   Dim b As Button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = text)
                                   If b IsNot Nothing Then
                                       t.Dispose()
                                       b.PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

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
        IO.File.Delete(file)
    End Sub

    <Fact> Public Sub StopAndCancelEndTheScanAndAMuteDeviceIsCountedInTheLog()
        AddCommDtm()
        Dim wnd As Form = OpenScan()
        Options(wnd, "chkConnectBefore")
        ' Stopped while the communication DTM connects.
        m_OnProgress = Sub()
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
        Assert.True(CType(Kernel, IPACTwareAction).SaveProject(file))
        Options(wnd, "chkConnectBefore")
        Assert.True(CType(Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        Pump()
        Assert.Equal({True, True, True, False}, {"chkAddFound", "chkConnectAfter", "chkUpload", "chkAutoScan"}.Select(Function(n) Find(Of CheckBox)(wnd, n).Checked))
        IO.File.Delete(file)
    End Sub

    ' The frame's events: a modal window gets m_OnModal once shown, then it is closed; others run as they are.
    Public Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowModalWindow
        Dim f As Form = CType(wnd, Form)
        Dim act As Action(Of Form) = m_OnModal
        If act Is Nothing Then Return
        m_OnModal = Nothing
        AddHandler f.Shown, Sub()
                                Try
                                    act(f)
                                Finally
                                    If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                                End Try
                            End Sub
    End Sub
    Public Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowWindow
    End Sub
    Public Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowProgressWindow
        Dim act As Action = m_OnProgress
        m_OnProgress = Nothing
        If act IsNot Nothing Then AddHandler CType(wnd, Form).Shown, Sub() act()
    End Sub
    Public Sub OnInitialisedFinished() Implements IPACTwareUIKernelEvents.OnInitialisedFinished
    End Sub
    Public Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem) Implements IPACTwareUIKernelEvents.OnShowDeviceMenu
    End Sub
End Class
