Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' The device catalogue (010) in the program as its start joins it, with the stand-in DTMs'
''' catalogue entries (standinbusmaster offers the stand-in bus, standindevice needs it).
''' </summary>
<Collection("Kernel")> Public Class CatalogueTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh program run. A test that needs another login replaces it, so the
    ''' field is not ReadOnly.
    ''' </summary>
    Private m_Run As New ProgramRun

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
    End Sub

    ''' <summary>Opens the docked catalogue view from the View menu; gives its window.</summary>
    Friend Shared Function View(ByVal run As ProgramRun) As Form
        run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Device catalogue")
        ' The catalogue view is the newest window in the UI's list.
        Return CType(run.UI.Item(run.UI.Count), Form)
    End Function

    ''' <summary>The catalogue names the grid lists.</summary>
    Friend Shared Function Rows(ByVal c As Control) As List(Of String)
        Dim grid As C1.Win.C1FlexGrid.C1FlexGrid = Find(Of C1.Win.C1FlexGrid.C1FlexGrid)(c, "flxModule")
        ' Row 0 is the grid's header, so entries run from 1 to Count - 1. Each row carries its
        ' catalogue node in UserData.
        Return Enumerable.Range(1, grid.Rows.Count - 1).Select(Function(i) CType(grid.Rows(i).UserData, IPACTwareCatalogueNode).Name).ToList()
    End Function

    ''' <summary>Selects the grid row of the entry, as a click on it does.</summary>
    Friend Shared Sub SelectRow(ByVal c As Control, ByVal name As String)
        ' Rows is 0-based while the data rows start at grid row 1, hence the +1. A missing name
        ' gives IndexOf -1 and so selects the header row.
        Find(Of C1.Win.C1FlexGrid.C1FlexGrid)(c, "flxModule").Select(Rows(c).IndexOf(name) + 1, 1)
    End Sub

    ''' <summary>Clicks the tab (by index) and selects the node of its tree found by the texts along its path below the root.</summary>
    Private Shared Sub SelectTree(ByVal c As Control, ByVal tab As Integer, ByVal ParamArray path As String())
        ' The tab index picks the tree at the same position in the list of tree names.
        Dim tree As TreeView = Find(Of TreeView)(c, {"treeCompany", "treeGroup", "treeTyp", "treeProtocoll"}(tab))
        Dim node As TreeNode = tree.Nodes(0)
        ' Setting SelectedIndex alone is not enough; the click lets the control react as it does
        ' to the user changing tabs.
        Find(Of TabControl)(c, "tabSort").SelectedIndex = tab
        Click(c, "tabSort")
        For Each text As String In path
            ' Each text must match exactly one child at its level, or Single fails the test.
            node = node.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = text)
        Next
        tree.SelectedNode = node
    End Sub

    ''' <summary>A context menu item of the grid.</summary>
    Friend Shared Function Item(ByVal wnd As Form, ByVal name As String) As MenuItem
        ' The loop climbs from the grid to the ctrlDeviceCatalogue that owns the context menu
        ' items. The items are non-public properties, read by reflection.
        Dim c As Control = Find(Of Control)(wnd, "flxModule").Parent
        Do Until TypeOf c Is PWCATALOGUE.ctrlDeviceCatalogue
            c = c.Parent
        Loop
        Return CType(c.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(c), MenuItem)
    End Function

    <Fact> Public Sub ViewBrowsesByVendorAndAddsTheSelectedEntryUnderTheSelectedNode()
        Dim c As Form = View(m_Run)
        SelectTree(c, 0, "Stand-in Devices")
        ' The rows are sorted before comparing because the grid's order is not asserted.
        Assert.Equal({"standinbusmaster", "standindevice"}, Rows(c).OrderBy(Function(n) n).ToArray())
        SelectRow(c, "standinbusmaster")
        ' Selecting a row makes that very entry object the kernel's selected catalogue node.
        Assert.Same(CatalogueEntry(m_Run.Kernel, "standinbusmaster"), m_Run.Kernel.SelectedCatalogueNode)
        Item(c, "mnModuleAdd").PerformClick()
        Pump()
        ' With no project node selected, the add puts the master at the top of the project.
        Dim master As IPACTwareProjectNode = m_Run.Kernel.Project.Collection.Item(1)
        Assert.Equal("standinbusmaster", master.CatalogueObject.Name)
        ' Selecting the master makes the next add go under it.
        m_Run.Kernel.SelectedProjectNode = master
        SelectRow(c, "standindevice")
        Item(c, "mnModuleAdd").PerformClick()
        Pump()
        Assert.Equal("standindevice", master.Childs.Item(1).CatalogueObject.Name)
    End Sub

    <Fact> Public Sub AddDevicePickerOffersWhatFitsTheSelectedNodeAndAddsTheChosenEntry()
        Dim offered As List(Of String) = Nothing
        Dim master As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        m_Run.Kernel.SelectedProjectNode = master
        ' The picker opens modally from the menu, so this action has run by the time Menu returns.
        ' The picker lists only standindevice, because the master offers the bus that
        ' standindevice needs.
        m_Run.Modal.Enqueue(Sub(f)
                                offered = Rows(f)
                                SelectRow(f, "standindevice")
                                Click(f, "btOk")
                            End Sub)
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Add device...")
        Assert.Equal({"standindevice"}, offered.ToArray())
        Assert.Equal("standindevice", master.Childs.Item(1).CatalogueObject.Name)
    End Sub

    <Fact> Public Sub UpdateFromTheMenuRescansWithProgressAndTheViewFollows()
        Dim c As Form = View(m_Run)
        SelectTree(c, 1, "Stand-in")
        SelectTree(c, 0, "Stand-in Devices")
        ' The old entry object is kept to show that the rescan replaces the entries.
        Dim before As IPACTwareCatalogueNode = CatalogueEntry(m_Run.Kernel, "standindevice")
        Dim progress As Boolean
        ' The handler only notes that a progress window reported at least once.
        m_Run.OnProgress = Sub(p) progress = True
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "Update device catalogue")
        Assert.True(progress)
        Assert.NotSame(before, CatalogueEntry(m_Run.Kernel, "standindevice"))
        Assert.Contains("standindevice", Rows(c))
        SelectRow(c, "standindevice")
        ' The grid's rows hold the new entry objects, so the selection points at the rescanned
        ' entry.
        Assert.Same(CatalogueEntry(m_Run.Kernel, "standindevice"), m_Run.Kernel.SelectedCatalogueNode)
        ' The other tab's tree was rebuilt without its selection: it opens at its root.
        Dim tree As TreeView = Find(Of TreeView)(c, "treeGroup")
        Assert.Null(tree.SelectedNode)
        Find(Of TabControl)(c, "tabSort").SelectedIndex = 1
        Click(c, "tabSort")
        Assert.Same(tree.Nodes(0), tree.SelectedNode)
    End Sub

    <Fact> Public Sub EachTabFiltersByItsOwnKey()
        Dim c As Form = View(m_Run)
        SelectTree(c, 1, "Stand-in")
        Assert.Equal({"standinbusmaster", "standindevice"}, Rows(c).OrderBy(Function(n) n).ToArray())
        SelectTree(c, 2, "Gerät")
        Assert.Contains("standindevice", Rows(c))
        Assert.DoesNotContain("standinbusmaster", Rows(c))
        SelectTree(c, 2, "Treiber")
        Assert.Contains("standinbusmaster", Rows(c))
        Assert.DoesNotContain("standindevice", Rows(c))
        ' On the protocol tab the path goes two levels deep, a bus and then the entry type under
        ' it.
        SelectTree(c, 3, "Stand-in field bus", "Gerät")
        Assert.Equal({"standindevice"}, Rows(c).ToArray())
    End Sub

    <Fact> Public Sub AnEntryWhoseProtocolIsNotOfferedCannotBeAddedAndTheKernelRefusesItWithAMessage()
        Dim c As Form = View(m_Run)
        SelectRow(c, "standindevice")
        ' No project node is selected, and standindevice needs a bus, so it cannot be added at the
        ' top.
        Assert.False(Item(c, "mnModuleAdd").Enabled)
        ' As a drop of the entry onto the project adds it.
        Assert.Equal(1, Dialogs(Sub() Assert.False(m_Run.Kernel.Project.AddProjectNode("", "", CType(m_Run.Kernel.SelectedCatalogueNode, IPACTwareDescriptor).id, Guid.NewGuid().ToString("B")))))
        Assert.Equal(0, m_Run.Kernel.Project.Collection.Count)
        SelectRow(c, "standinbusmaster")
        Assert.True(Item(c, "mnModuleAdd").Enabled)
    End Sub

    <Fact> Public Sub MaintenanceRoleMayNotAddNorSeeHiddenEntries()
        m_Run.Dispose()
        ' A fresh start with a different login; the next assert checks the role it gave.
        m_Run = New ProgramRun(2)
        Assert.Equal(PACTwareEnumUserRole.ID_USER_MAINTENANCE, m_Run.Kernel.UserRole)
        Dim c As Form = View(m_Run)
        SelectRow(c, "standinbusmaster")
        Item(c, "mnModuleAdd").PerformClick()
        Pump()
        ' The add is refused for this role, so the project stays empty.
        Assert.Equal(0, m_Run.Kernel.Project.Collection.Count)
        Assert.False(Find(Of Control)(c, "pnlShowHidden").Visible)
    End Sub
End Class
