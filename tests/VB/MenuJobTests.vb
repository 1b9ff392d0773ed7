Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' The frame's menu jobs in the program as its start joins it: a device's Properties, the add-ins'
''' About windows from Help, and opening an old project file whose loader fails here.
''' </summary>
<Collection("Kernel")> Public Class MenuJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test starts its own program run and
    ''' Dispose ends it.
    ''' </summary>
    Private ReadOnly m_Run As New ProgramRun

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
    End Sub

    <Fact> Public Sub DevicePropertiesShowsTheSelectedDevicesPropertiesWindow()
        Dim node As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        m_Run.Kernel.SelectedProjectNode = node
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Properties")
        ' The newest window in the UI list is taken as the Properties window; its Source must be
        ' the selected node.
        Dim wnd As Form = CType(m_Run.UI.Item(m_Run.UI.Count), Form)
        Assert.Same(node, CType(wnd, IPACTwareWindow).Source)
        Assert.Equal("standinbusmaster", Find(Of TextBox)(wnd, "txtDtm").Text)
    End Sub

    <Fact> Public Sub HelpOpensEachAddinsAboutWithNameVersionAndPathAndOkClosesIt()
        Dim plain As Integer = 0
        ' The loop goes over a copy of the add-in list.
        For Each addin As IPACTwareAddinKernel In m_Run.UI.Addins.ToArray()
            Dim about As IPACTwareWindow = Nothing
            Dim texts As String() = Nothing
            Dim open As Boolean = True
            ' The handler runs on the modal About window. It records the window for every add-in,
            ' but it reads the three texts and clicks OK only when the shared About control is on
            ' the window.
            m_Run.Modal.Enqueue(Sub(f)
                                    about = CType(f, IPACTwareWindow)
                                    ' the About the parts without one of their own take from 003
                                    If f.Controls.OfType(Of PWUtil3.ctrlAddinAbout)().Any() Then
                                        texts = {"lblTitle", "txtVersion", "txtPath"}.Select(Function(n) Find(Of Control)(f, n).Text).ToArray()
                                        Click(f, "btOK")
                                        open = f.Visible
                                    End If
                                End Sub)
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_HELP, CType(addin, IPACTwareInfomation).Name)
            Assert.Same(addin, about.Source)
            Assert.Equal(PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, about.UiTyp)
            ' Add-ins with an About of their own leave texts as Nothing and are checked only for
            ' their source and window type.
            If texts Is Nothing Then Continue For
            plain += 1
            Assert.Equal({CType(addin, IPACTwareInfomation).Name, CType(addin, IPACTwareDescriptor).version, addin.GetType().Assembly.Location}, texts)
            Assert.False(open)
        Next
        ' Exactly four add-ins show the shared About.
        Assert.Equal(4, plain)
    End Sub

    <Fact> Public Sub OpeningAnOldProjectFileReportsTheFailureAndTheProgramGoesOn()
        Dim node As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "MenuJobTests.PW")
        Dim report As String = Nothing
        Dim windows As Integer = m_Run.UI.Count
        ' The file's content is not a project, so its loader must fail.
        IO.File.WriteAllText(file, "no project")
        ' the changed project is not saved: No, then Yes to dropping its changes
        m_Run.Modal.Enqueue(Sub(f)
                                ' Yes is queued before No is clicked, ready for the box that asks
                                ' about dropping the changes.
                                Answer("Yes")
                                Click(f, "btNo")
                            End Sub)
        ' The second modal window is the failure report; its message is kept for the check below.
        m_Run.Modal.Enqueue(Sub(f) report = Find(Of Control)(f, "txtMsg").Text)
        FileName(file)
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_FILE, "Open...")
        ' Waits until the window count is back to what it was before the open.
        Pump(Function() m_Run.UI.Count = windows)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.Contains("MenuJobTests.PW", report)
        Assert.Equal(windows, m_Run.UI.Count)
        ' The failed open left the project as it was: the first node is still the same one.
        Assert.Same(node, m_Run.Kernel.Project.Collection.Item(1))
        ' Adding a node still works, so the kernel goes on after the failure.
        m_Run.AddNode("standindevice", node)
    End Sub

End Class
