Imports PWID
Imports PWPO

''' <summary>A control the frame hosts; it logs the calls and can refuse to unload.</summary>
Public Class ctrlFrameTest
    Inherits UserControl
    Implements IPACTwareControl

    Public Shared Log As New List(Of String)
    Public Shared RefuseUnload As Boolean
    Private m_Events As IPACTwareControlEvents

    Public Function Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements IPACTwareControl.Initialise
        Log.Add("Initialise " & typinfo)
        m_Events = eventsink
        Return True
    End Function

    Public Function Unload() As Boolean Implements IPACTwareControl.Unload
        Log.Add("Unload")
        If RefuseUnload Then Return False
        m_Events.OnUnload()
        Return True
    End Function

    Public Property Language() As Integer Implements IPACTwareControl.Language
End Class

''' <summary>
''' An add-in asking for windows: typinfo "APP" has no ProgId, any other gives ProgId. Its View menu
''' holds "Test window" and "Test app".
''' </summary>
Public Class FrameTestSource
    Implements IPACTwareDescriptor, IPACTwareControlInformation, IPACTwareWindowEvents, IPACTwareAddinKernel, IPACTwareUIKernelEvents, IPACTwareUIKernelEvents3, IPACTwareErrorhandlerEvents

    Public ProgId As String = "ctrlFrameTest"
    Public UnloadOnLoad As Boolean
    Public Log As New List(Of String)

    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Return If(typinfo = "APP", "", ProgId)
    End Function
    Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        Log.Add("OnLoad")
        If UnloadOnLoad Then wnd.Unload()
    End Sub
    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        Log.Add("UnloadValid")
        Return True
    End Function
    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        Log.Add("OnUnload")
    End Sub
    Public Function StartApplication(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareAddinKernel.StartApplication
        Log.Add("StartApplication " & typinfo)
        Return "started"
    End Function
    Public Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean Implements IPACTwareAddinKernel.Initialise
        Return kernel.AddEventSink(Me)
    End Function
    Public Sub OnInitialisedFinished() Implements IPACTwareUIKernelEvents.OnInitialisedFinished
        Log.Add("OnInitialisedFinished")
    End Sub
    Public Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowWindow
    End Sub
    Public Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowModalWindow
    End Sub
    Public Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowProgressWindow
    End Sub
    Public Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem) Implements IPACTwareUIKernelEvents.OnShowDeviceMenu
    End Sub
    Public Sub OnAdd(ByVal id As String) Implements IPACTwareErrorhandlerEvents.OnAdd
        Log.Add("Error")
    End Sub
    Public Sub OnAcknowledge() Implements IPACTwareErrorhandlerEvents.OnAcknowledge
    End Sub
    Public Sub OnClear() Implements IPACTwareErrorhandlerEvents.OnClear
    End Sub
    Public Function Unload() As Boolean Implements IPACTwareAddinKernel.Unload
        Log.Add("AddinUnload")
        Return True
    End Function
    Public Function GetMenu(ByVal typ As PACTwareEnumMenuTyp, ByVal node As IPACTwareProjectNode) As IPACTwareMenu Implements IPACTwareAddinKernel.GetMenu
        If typ <> PACTwareEnumMenuTyp.ID_MENU_VIEW Then Return Nothing
        Dim menu As New PWUtil3.clsMenu
        menu.Add(New PWUtil3.clsMenuItem("Test window", False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "WND"))
        menu.Add(New PWUtil3.clsMenuItem("Test app", False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "APP"))
        Return menu
    End Function
    Public Function TerminateApplication(ByVal refid As String) As Boolean Implements IPACTwareAddinKernel.TerminateApplication
        Return True
    End Function
    Public ReadOnly Property Typ() As PACTwareEnumAddinTyp Implements IPACTwareAddinKernel.Typ
    Public Property Language() As Integer Implements IPACTwareAddinKernel.Language
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return "{F7A5D0C3-1B2E-4D5F-8A9B-0C1D2E3F4A5B}"
        End Get
    End Property
    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
    Public ReadOnly Property DescriptorTyp() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
    Public Sub OnShowPlantNodeMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem) Implements IPACTwareUIKernelEvents3.OnShowPlantNodeMenu
    End Sub
    Public Sub OnStartAsyncAction(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareUIKernelEvents3.OnStartAsyncAction
        Log.Add("OnStartAsyncAction " & refid & " " & success)
    End Sub
End Class

''' <summary>Action providers that end at once (as the database's loader does) with the given results.</summary>
Public Class FrameTestProviders
    Implements IPACTwareAsyncActionProviderCollection, IPACTwareAsyncActionProvider

    Private m_Results As Boolean()
    Private m_Next As Integer
    Public Sub New(ByVal ParamArray results As Boolean())
        m_Results = results
    End Sub
    Public ReadOnly Property Count() As Integer Implements IPACTwareAsyncActionProviderCollection.Count
        Get
            Return m_Results.Length
        End Get
    End Property
    Public Function Item(ByVal index As Object) As IPACTwareAsyncActionProvider Implements IPACTwareAsyncActionProviderCollection.Item
        Return Me
    End Function
    Public Function StartAction(ByVal refid As String, ByVal events As IPACTwareAsyncActionEvents) As Boolean Implements IPACTwareAsyncActionProvider.StartAction
        m_Next += 1
        events.OnEndAction(refid, m_Results(m_Next - 1))
        Return False
    End Function
    Public Sub CancelAction(ByVal refid As String) Implements IPACTwareAsyncActionProvider.CancelAction
    End Sub
    Public ReadOnly Property Caption() As String Implements IPACTwareAsyncActionProvider.Caption
End Class

''' <summary>A kernel whose Initialise fails.</summary>
Public Class FrameTestFailingKernel
    Implements IPACTwareKernelInt
    Public Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean Implements IPACTwareKernelInt.Initialise
        Return False
    End Function
    Public Function DeviceObjects() As IPACTwareDeviceCollection Implements IPACTwareKernelInt.DeviceObjects
        Return Nothing
    End Function
    Public Function SaveDeviceCatalogue() As Boolean Implements IPACTwareKernelInt.SaveDeviceCatalogue
        Return False
    End Function
    Public Sub Terminate() Implements IPACTwareKernelInt.Terminate
    End Sub
    Public WriteOnly Property Language() As Integer Implements IPACTwareKernelInt.Language
        Set(ByVal value As Integer)
        End Set
    End Property
End Class

''' <summary>In the kernel's collection, which runs alone: it sets the program's registry entries and shows windows.</summary>
<Collection("Kernel")> Public Class FrameTests
    Implements IDisposable

    Private Const CTESTADDIN As String = "PWADDIN\{F7A5D0C3-1B2E-4D5F-8A9B-0C1D2E3F4A5B}"
    Private m_Main As New frmMain
    Private m_UI As New clsUIKernel(m_Main)
    Private m_Src As New FrameTestSource
    Private m_Password4 As String

    Public Sub New()
        ctrlFrameTest.Log.Clear()
        ctrlFrameTest.RefuseUnload = False
        m_Main.UIKernel = m_UI
    End Sub

    ''' <summary>
    ''' Starts the frame with the real kernel and the parts of the repository's program/ as the
    ''' settings file registers them, with this file's add-in as the only add-in; the administrator (empty password) logs in
    ''' without the login window.
    ''' </summary>
    Private Function StartWithKernel() As FrameTestSource
        ApplyProgramSettings()
        ' only this file's add-in: the parts' add-ins have their own tests (the next start registers them again)
        RegistryCleanup.DeleteKeyTree(clsUIKernel.CREGPATH & "\PWADDIN")
        PWUtil3.clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, clsUIKernel.CREGPATH, CTESTADDIN, "PATH", GetType(FrameTestSource).Assembly.Location)
        PWUtil3.clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, clsUIKernel.CREGPATH, CTESTADDIN, "OBJECT", "FrameTestSource")
        ' keys spelled as the parts read them (Mono keeps one copy of a key per spelling of its path)
        m_Password4 = Password(4)
        Password(4, CEMPTYPASSWORD)
        Assert.True(m_UI.Start(New PWBO.clsPWBO))
        Return m_UI.Addins.OfType(Of FrameTestSource)().Single()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Password4 Is Nothing Then Exit Sub
        Password(4, m_Password4)
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(clsUIKernel.CREGPATH & "\" & CTESTADDIN, False)
        m_UI.ExitProgram()
    End Sub

    <Fact> Public Sub StartLoadsTheAddinsWhoseMenuItemsOpenTheirWindows()
        Dim addin As FrameTestSource = StartWithKernel()
        Assert.Equal(New String() {"OnInitialisedFinished"}, addin.Log.ToArray())
        Dim view As ToolStripMenuItem = m_Main.TopMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW)
        m_Main.BuildMenu(view)
        Dim count As Integer = m_UI.Count
        view.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Test window").PerformClick()
        Assert.Equal(count + 1, m_UI.Count)
        Assert.Same(addin, m_UI.Item(m_UI.Count).Source)
    End Sub

    <Fact> Public Sub ProjectSavedAndOpenedAgainLoadsThroughTheAsyncAction()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "FrameTest.PW3")
        StartWithKernel()
        Dim action As IPACTwareAction = CType(m_UI.PACTwareKernel(), IPACTwareAction)
        Assert.True(action.SaveProject(file))
        Assert.True(action.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        Assert.Equal(file, m_UI.PACTwareKernel().Project.Name)
        IO.File.Delete(file)
    End Sub

    <Fact> Public Sub ExitUnloadsAddinsAndWindowsAndTerminatesTheKernel()
        Dim addin As FrameTestSource = StartWithKernel()
        m_UI.ShowWindow(addin, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "WND")
        Assert.True(m_UI.ExitProgram())
        Assert.Equal(New String() {"OnInitialisedFinished", "AddinUnload", "UnloadValid", "OnUnload"}, addin.Log.ToArray())
        Assert.Equal(0, m_UI.Count)
        Assert.Null(m_UI.PACTwareKernel())
    End Sub

    <Fact> Public Sub ModalWindowBlocksUntilUnloadedAndReturnsItsId()
        m_Src.UnloadOnLoad = True
        Dim id As String = m_UI.ShowModalWindow(m_Src, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "WND")
        Assert.NotEqual("", id)
        Assert.Equal(New String() {"OnLoad", "UnloadValid", "OnUnload"}, m_Src.Log.ToArray())
        Assert.Equal(New String() {"Initialise WND", "Unload"}, ctrlFrameTest.Log.ToArray())
        Assert.Equal(0, m_UI.Count)
    End Sub

    <Fact> Public Sub ProgIdResolvesBareAssemblyAndPathForms()
        Dim t As Type = GetType(ctrlFrameTest)
        Assert.Equal(t, m_UI.ResolveProgId("ctrlFrameTest", m_Src))
        Assert.Equal(t, m_UI.ResolveProgId("PWTests.ctrlFrameTest", New Object))
        Assert.Equal(t, m_UI.ResolveProgId(t.Assembly.Location & "|PWTests.ctrlFrameTest", New Object))
    End Sub

    <Fact> Public Sub MenuClickOpensTheProgIdsWindowElseStartsTheApplication()
        Dim id As String = m_UI.MenuClick(m_Src, New PWUtil3.clsMenuItem("Window", False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "WND"))
        Assert.Equal(1, m_UI.Count)
        Assert.True(m_UI.Item(id).Unload())
        Assert.Equal("started", m_UI.MenuClick(m_Src, New PWUtil3.clsMenuItem("App", False, True, Nothing, Nothing, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "APP")))
        Assert.Contains("StartApplication APP", m_Src.Log)
    End Sub

    <Fact> Public Sub AsyncActionReportsSuccessOnlyWhenEveryProviderSucceeds()
        m_UI.AddEventSink3(m_Src)
        Assert.True(m_UI.StartAsyncAction("ok", "Load", New FrameTestProviders(True, True)))
        Assert.True(m_UI.StartAsyncAction("fail", "Load", New FrameTestProviders(True, False)))
        Assert.Equal(New String() {"OnStartAsyncAction ok True", "OnStartAsyncAction fail False"}, m_Src.Log.ToArray())
    End Sub

    <Fact> Public Sub UnknownProgIdOpensNothingAndReachesTheKernelsErrorSinks()
        Dim addin As FrameTestSource = StartWithKernel()
        ' the error dialog add-in shows no dialog then
        Assert.True(m_UI.SetParameter(m_UI.GetParameter().Replace("showDialogOnDeviceError=""1""", "showDialogOnDeviceError=""0""")))
        CType(m_UI.PACTwareKernel(), IPACTwareErrorHandler).AddEventSink(addin)
        addin.ProgId = "ctrlNoSuchControl"
        Dim count As Integer = m_UI.Count
        Assert.Equal("", m_UI.ShowWindow(addin, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "WND"))
        Assert.Equal(count, m_UI.Count)
        Assert.Equal("Error", addin.Log.Last())
    End Sub

    <Fact> Public Sub ControlRefusingUnloadKeepsItsWindowOpenAgainstUnloadAndCloseBox()
        m_Main.Show()
        Dim id As String = m_UI.ShowWindow(m_Src, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "WND")
        ctrlFrameTest.RefuseUnload = True
        Assert.False(m_UI.Item(id).Unload())
        CType(m_UI.Item(id), Form).Close()
        Assert.True(CType(m_UI.Item(id), Form).Visible)
        Assert.DoesNotContain("OnUnload", m_Src.Log)
        ctrlFrameTest.RefuseUnload = False
        Assert.True(m_UI.Item(id).Unload())
        Assert.Equal(0, m_UI.Count)
    End Sub

    <Fact> Public Sub SettingsSetPlainValuesAtEveryStartAndDefaultsOnlyWhereMissing()
        Dim file As String = IO.Path.GetTempFileName()
        Dim key As String = "HKEY_LOCAL_MACHINE\" & clsUIKernel.CREGPATH & "FrameTest"
        IO.File.WriteAllLines(file, New String() {"; comment", "[FrameTest]", "PATH=$(ProgramPath)x.dll", "User?=1"})
        Try
            modMain.ApplySettings(file, "/p")
            Microsoft.Win32.Registry.SetValue(key, "PATH", "old")
            Microsoft.Win32.Registry.SetValue(key, "User", "2")
            modMain.ApplySettings(file, "/p")
            Assert.Equal("/p/x.dll", Microsoft.Win32.Registry.GetValue(key, "PATH", ""))
            Assert.Equal("2", Microsoft.Win32.Registry.GetValue(key, "User", ""))
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(clsUIKernel.CREGPATH & "FrameTest")
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact> Public Sub KernelFailingToInitialiseStopsTheStart()
        Assert.False(m_UI.Start(New FrameTestFailingKernel))
        Assert.Null(m_UI.PACTwareKernel())
        Assert.Empty(m_UI.Addins)
    End Sub
End Class
