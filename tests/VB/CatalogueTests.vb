Imports PWID
Imports PWPO
Imports Microsoft.Win32

''' <summary>
''' Plays the user in the frame's modal windows: each one's control goes to the next queued action,
''' and the window is unloaded afterwards (Unload does nothing once the action has closed it).
''' </summary>
Public Class CatalogueTestUser
    Implements IPACTwareUIKernelEvents, IPACTwareWindowEvents

    Public Actions As New Queue(Of Action(Of Control))
    Public Shown As New List(Of String)

    Public Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowModalWindow
        wnd.AddEventSink(Me)
    End Sub
    Public Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowProgressWindow
        Shown.Add("progress")
    End Sub
    Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        Dim c As Control = CType(wnd, Form).Controls(0)
        Shown.Add(c.GetType().Name)
        If Actions.Count > 0 Then Actions.Dequeue()(c)
        wnd.Unload()
    End Sub
    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        Return True
    End Function
    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
    End Sub
    Public Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow) Implements IPACTwareUIKernelEvents.OnShowWindow
    End Sub
    Public Sub OnInitialisedFinished() Implements IPACTwareUIKernelEvents.OnInitialisedFinished
    End Sub
    Public Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem) Implements IPACTwareUIKernelEvents.OnShowDeviceMenu
    End Sub
End Class

''' <summary>
''' The device catalogue (010) as the program starts it: the frame with the real kernel, the parts and
''' the stand-in DTM catalogue (standinbusmaster offers the stand-in bus, standindevice needs it) that
''' the settings file registers. The catalogue file is given back when done.
''' </summary>
<Collection("Kernel")> Public Class CatalogueTests
    Implements IDisposable

    Private m_Main As frmMain
    Private m_UI As clsUIKernel
    Private m_User As New CatalogueTestUser
    Private m_Program As String
    Private m_Passwords As String()
    Private m_Cat As Byte()

    Public Sub New()
        m_Program = ApplyProgramSettings()
        m_Passwords = {Password(2), Password(4)}
        ' The start scans the catalogue afresh when the file is missing.
        If IO.File.Exists(IO.Path.Combine(m_Program, "PACTWARE.CAT")) Then
            m_Cat = IO.File.ReadAllBytes(IO.Path.Combine(m_Program, "PACTWARE.CAT"))
            IO.File.Delete(IO.Path.Combine(m_Program, "PACTWARE.CAT"))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_UI IsNot Nothing Then m_UI.ExitProgram()
        If m_Main IsNot Nothing Then m_Main.Dispose()
        Password(2, m_Passwords(0))
        Password(4, m_Passwords(1))
        If m_Cat IsNot Nothing Then IO.File.WriteAllBytes(IO.Path.Combine(m_Program, "PACTWARE.CAT"), m_Cat)
    End Sub

    ''' <summary>
    ''' Starts the program; user -1 is the administrator (no login window), else the login window
    ''' logs in the user of that index (role index + 1) with an empty password.
    ''' </summary>
    Private Function Start(Optional ByVal user As Integer = -1) As IPACTwareKernel
        m_Main = New frmMain
        m_UI = New clsUIKernel(m_Main)
        m_Main.UIKernel = m_UI
        m_UI.AddEventSink(m_User)
        If user < 0 Then
            Password(4, CEMPTYPASSWORD)
        Else
            Password(4, "")
            Password(user, CEMPTYPASSWORD)
            m_User.Actions.Enqueue(Sub(c)
                                       CType(Find(c, "cmbUser"), ComboBox).SelectedIndex = user
                                       KernelTestWindow.Click(c, "btOk_Click")
                                   End Sub)
        End If
        Assert.True(m_UI.Start(New PWBO.clsPWBO))
        m_Main.Show()
        ' the catalogue scan goes on through the message loop
        Application.DoEvents()
        Return m_UI.PACTwareKernel()
    End Function

    Private Shared Function Find(ByVal c As Control, ByVal name As String) As Object
        Return c.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Clicks a frame menu item (top menu typ, item text without the mnemonic).</summary>
    Private Sub Menu(ByVal typ As PACTwareEnumMenuTyp, ByVal text As String)
        Dim top As ToolStripMenuItem = m_Main.TopMenu(typ)
        m_Main.BuildMenu(top)
        top.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text.Replace("&", "") = text).PerformClick()
    End Sub

    ''' <summary>Opens the docked catalogue view from the View menu; gives its control.</summary>
    Private Function View() As Control
        Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Device catalogue")
        Return CType(m_UI.Item(m_UI.Count), Form).Controls(0)
    End Function

    ''' <summary>The catalogue names the grid lists.</summary>
    Private Shared Function Rows(ByVal c As Control) As List(Of String)
        Dim grid As Object = Find(c, "flxModule")
        Dim names As New List(Of String)
        For i As Integer = 1 To grid.Rows.Count - 1
            names.Add(CType(grid.Rows(i).UserData, IPACTwareCatalogueNode).Name)
        Next
        Return names
    End Function

    ''' <summary>Selects the grid row of the entry, as a click on it does.</summary>
    Private Shared Sub SelectRow(ByVal c As Control, ByVal name As String)
        Find(c, "flxModule").Select(Rows(c).IndexOf(name) + 1, 1)
    End Sub

    ''' <summary>Selects the node of the tree on tab index tab found by the texts along its path below the root.</summary>
    Private Shared Sub SelectTree(ByVal c As Control, ByVal tab As Integer, ByVal ParamArray path As String())
        Dim tree As TreeView = CType(Find(c, New String() {"treeCompany", "treeGroup", "treeTyp", "treeProtocoll"}(tab)), TreeView)
        Dim node As TreeNode = tree.Nodes(0)
        CType(Find(c, "tabSort"), TabControl).SelectedIndex = tab
        KernelTestWindow.Click(c, "tabSort_Click")
        For Each text As String In path
            node = node.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = text)
        Next
        tree.SelectedNode = node
    End Sub

    ''' <summary>A context menu item of the grid.</summary>
    Private Shared Function Item(ByVal c As Control, ByVal name As String) As MenuItem
        Return CType(c.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c), MenuItem)
    End Function


    ''' <summary>Runs action, closing every message box it shows; gives their number.</summary>
    Private Shared Function MessageBoxes(ByVal action As Action) As Integer
        Dim count As Integer = 0
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                           If f.GetType().Name.Contains("MessageBox") Then count += 1 : f.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
            timer.Stop()
        End Using
        Return count
    End Function

    <Fact> Public Sub BrowseByVendorAndTheSelectedRowBecomesTheKernelsCatalogueNode()
        Dim kernel As IPACTwareKernel = Start()
        Dim c As Control = View()
        SelectTree(c, 0, "Stand-in Devices")
        Assert.Equal(New String() {"standinbusmaster", "standindevice"}, Rows(c).OrderBy(Function(n) n).ToArray())
        SelectRow(c, "standindevice")
        Assert.Same(CatalogueEntry(kernel, "standindevice"), kernel.SelectedCatalogueNode)
    End Sub

    <Fact> Public Sub AddFromTheMenuAndByDoubleClickUnderTheSelectedProjectNode()
        Dim kernel As IPACTwareKernel = Start()
        Dim c As Control = View()
        SelectRow(c, "standinbusmaster")
        KernelTestWindow.Click(c, "mnModuleAdd_Click")
        Dim master As IPACTwareProjectNode = kernel.Project.Collection.Item(1)
        Assert.Equal("standinbusmaster", master.CatalogueObject.Name)
        kernel.SelectedProjectNode = master
        SelectRow(c, "standindevice")
        c.GetType().GetMethod("flxModule_MouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, New Object() {Nothing, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
        KernelTestWindow.Click(c, "flxModule_DoubleClick")
        Application.DoEvents()
        Assert.Equal(1, master.Childs.Count)
        Assert.Equal("standindevice", master.Childs.Item(1).CatalogueObject.Name)
    End Sub

    <Fact> Public Sub InfoOpensTheEntrysWindowModally()
        Dim kernel As IPACTwareKernel = Start()
        Dim c As Control = View()
        Dim component As String = ""
        SelectRow(c, "standindevice")
        Assert.True(Item(c, "mnModuleInfo").Enabled)
        m_User.Actions.Enqueue(Sub(a) component = Find(a, "txtComponent").Text)
        KernelTestWindow.Click(c, "mnModuleInfo_Click")
        Assert.Equal("StandInDTM.Device", component)
    End Sub

    <Fact> Public Sub AddDevicePickerOffersWhatFitsTheSelectedNodeAndAddsTheChosenEntry()
        Dim kernel As IPACTwareKernel = Start()
        Dim offered As List(Of String) = Nothing
        Assert.True(kernel.Project.AddProjectNode("", "", CType(CatalogueEntry(kernel, "standinbusmaster"), IPACTwareDescriptor).id, "master"))
        Dim master As IPACTwareProjectNode = kernel.Project.Collection.Item(1)
        kernel.SelectedProjectNode = master
        m_User.Actions.Enqueue(Sub(a)
                                   offered = Rows(a)
                                   SelectRow(a, "standindevice")
                                   KernelTestWindow.Click(a, "btOk_Click")
                               End Sub)
        Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Add device...")
        Assert.Equal(New String() {"standindevice"}, offered.ToArray())
        Assert.Same(CatalogueEntry(kernel, "standindevice"), kernel.SelectedCatalogueNode)
        Assert.Equal("standindevice", master.Childs.Item(1).CatalogueObject.Name)
    End Sub

    <Fact> Public Sub AdministrationHidesAnEntryAndTheSavedCatalogueKeepsItHidden()
        Dim kernel As IPACTwareKernel = Start()
        m_User.Actions.Enqueue(Sub(a)
                                   SelectRow(a, "standindevice")
                                   KernelTestWindow.Click(a, "Check_Click", "btUncheck")
                                   KernelTestWindow.Click(a, "btOk_Click")
                               End Sub)
        Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "Catalogue administration...")
        Assert.False(CatalogueEntry(kernel, "standindevice").Visible)
        m_UI.ExitProgram()
        kernel = Start()
        Assert.False(CatalogueEntry(kernel, "standindevice").Visible)
        Assert.True(CatalogueEntry(kernel, "standinbusmaster").Visible)
    End Sub

    <Fact> Public Sub UpdateFromTheMenuRescansWithProgressAndTheViewFollows()
        Dim kernel As IPACTwareKernel = Start()
        Dim c As Control = View()
        Dim before As IPACTwareCatalogueNode = CatalogueEntry(kernel, "standindevice")
        Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "Update device catalogue")
        Application.DoEvents()
        Assert.Contains("progress", m_User.Shown)
        Assert.NotSame(before, CatalogueEntry(kernel, "standindevice"))
        Assert.Same(CatalogueEntry(kernel, "standindevice"), CType(Find(c, "flxModule").Rows(Rows(c).IndexOf("standindevice") + 1).UserData, IPACTwareCatalogueNode))
    End Sub

    <Fact> Public Sub ProtocolsMustFitOrTheAddIsRefusedWithAMessage()
        Dim kernel As IPACTwareKernel = Start()
        Dim c As Control = View()
        Dim add As MenuItem = Item(c, "mnModuleAdd")
        SelectRow(c, "standindevice")
        Assert.False(add.Enabled)
        Assert.Equal(1, MessageBoxes(Sub() KernelTestWindow.Click(c, "mnModuleAdd_Click")))
        Assert.Equal(0, kernel.Project.Collection.Count)
        SelectRow(c, "standinbusmaster")
        Assert.True(add.Enabled)
    End Sub

    <Fact> Public Sub MaintenanceRoleMayNotAddNorSeeHiddenEntries()
        Dim kernel As IPACTwareKernel = Start(2)
        Assert.Equal(PACTwareEnumUserRole.ID_USER_MAINTENANCE, kernel.UserRole)
        Dim c As Control = View()
        SelectRow(c, "standinbusmaster")
        KernelTestWindow.Click(c, "mnModuleAdd_Click")
        Assert.Equal(0, kernel.Project.Collection.Count)
        Assert.False(Find(c, "pnlShowHidden").Visible)
    End Sub

    <Fact> Public Sub HiddenEntriesAreListedOnlyWithShowHidden()
        Dim kernel As IPACTwareKernel = Start()
        CatalogueEntry(kernel, "standindevice").Visible = False
        Dim c As Control = View()
        Dim show As CheckBox = CType(Find(c, "chkShowHidden"), CheckBox)
        show.Checked = False
        KernelTestWindow.Click(c, "chkShowHidden_Click")
        Assert.DoesNotContain("standindevice", Rows(c))
        show.Checked = True
        KernelTestWindow.Click(c, "chkShowHidden_Click")
        Assert.Contains("standindevice", Rows(c))
    End Sub

    <Fact> Public Sub EachTabFiltersByItsOwnKey()
        Start()
        Dim c As Control = View()
        SelectTree(c, 1, "Stand-in")
        Assert.Equal(New String() {"standinbusmaster", "standindevice"}, Rows(c).OrderBy(Function(n) n).ToArray())
        SelectTree(c, 2, "Gerät")
        Assert.Contains("standindevice", Rows(c))
        Assert.DoesNotContain("standinbusmaster", Rows(c))
        SelectTree(c, 2, "Treiber")
        Assert.Contains("standinbusmaster", Rows(c))
        Assert.DoesNotContain("standindevice", Rows(c))
        SelectTree(c, 3, "Stand-in field bus", "Gerät")
        Assert.Equal(New String() {"standindevice"}, Rows(c).ToArray())
    End Sub
End Class
