Imports PWID
Imports Microsoft.Win32

''' <summary>
''' The PW-IDL device object (013, PWDO_PWIDL) as the kernel loads it from PWDO\PWDO_PWIDL, driving
''' the stand-in DTMs (stubs/StandInDTM) that its catalogue scan finds through their settings.
''' </summary>
<Collection("Kernel")> Public Class PWDOPWIDLTests
    Implements IDisposable
    Private m_UI As New KernelTestUI
    Private m_Kernel As IPACTwareKernel
    Private Shared m_Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private m_Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pwidl" & Guid.NewGuid().ToString("N"))

    ''' <summary>The kernel's settings (as KernelTests has them), then the stand-ins' settings fragment.</summary>
    Public Sub New()
        Dim tests As New KernelTests
        IO.Directory.CreateDirectory(m_Dir)
        RegistryCleanup.DeleteKeyTree("Software\PACTware Edition 2\Components")
        ' Applied the way the frame applies its settings file at start.
        PWPO.modMain.ApplySettings(IO.Path.Combine(m_Bin, "..", "..", "..", "stubs", "StandInDTM", "settings.fragment"), m_Bin)
        ' A catalogue entry whose DTM is not installed.
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\PACTware Edition 2\Components\standinmissing")
            k.SetValue("", "StandInDTM.Missing")
        End Using
        ' Log in as planning engineer (role index 3, password "pw3").
        m_UI.Modal = Function(src, typinfo)
                         KernelTestWindow.Open(src, PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, typinfo,
                             Sub(c)
                                 CType(c, PWUA.ctrlUserLogin).cmbUser.SelectedIndex = 3
                                 CType(c, PWUA.ctrlUserLogin).txtPassword.Text = "pw3"
                                 KernelTestWindow.Click(c, "btOk_Click")
                             End Sub)
                         Return "1"
                     End Function
        m_Kernel = New PWBO.clsPWBO
        Assert.True(CType(m_Kernel, IPACTwareKernelInt).Initialise(m_UI))
    End Sub

    ''' <summary>The device object and its catalogue are left registered for no other test.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(KernelTests.CREG & "PWDO\PWDO_PWIDL", False)
        RegistryCleanup.DeleteKeyTree("Software\PACTware Edition 2\Components")
    End Sub

    Private Function Catalogue(ByVal name As String) As IPACTwareCatalogueNode
        Return CatalogueEntry(m_Kernel, name)
    End Function

    ''' <summary>Adds a node of the catalogue entry under parent (Nothing: at the root); gives the new node.</summary>
    Private Function Add(ByVal parent As IPACTwareProjectNode, ByVal name As String) As IPACTwareProjectNode
        Dim count As Integer = m_Kernel.Project.Collection.Count
        If Not m_Kernel.Project.AddProjectNode(If(parent Is Nothing, "", parent.id), "", CType(Catalogue(name), IPACTwareDescriptor).id, Guid.NewGuid().ToString()) Then Return Nothing
        Assert.Equal(count + 1, m_Kernel.Project.Collection.Count)
        Return m_Kernel.Project.Collection.Item(count + 1)
    End Function

    <Fact> Public Sub CatalogueScanListsTheStandInDTMs()
        Dim master As IPACTwareCatalogueNode = Catalogue("standinbusmaster")
        Dim device As IPACTwareCatalogueNode = Catalogue("standindevice")
        Assert.Equal("Stand-in Devices", master.Vendor)
        Assert.Equal("Stand-in", device.Group)
        Assert.Equal("STANDINBUS", master.SupportedProtocols.Item(1).Id)
        Assert.Equal(0, master.RequiredProtocols.Count)
        Assert.Equal("Stand-in field bus", device.RequiredProtocols.Item(1).Name)
        Assert.NotNull(device.Icon)
    End Sub

    <Fact> Public Sub DevicesAreAddedAtTheRootAndUnderTheBusMaster()
        Dim master As IPACTwareProjectNode = Add(Nothing, "standinbusmaster")
        Dim device As IPACTwareProjectNode = Add(master, "standindevice")
        Assert.Same(master, device.Parents.Item(1))
        Assert.Equal(1, master.Childs.Count)
        Assert.Contains("TAG1", device.Caption)
    End Sub

    Private Function Dtm(ByVal node As IPACTwareProjectNode) As PACTwareDTM.PACTwareConfigDTM
        Return CType(node.ObjectPointer, PACTwareDTM.PACTwareConfigDTM)
    End Function

    Private Function Value(ByVal node As IPACTwareProjectNode, ByVal name As String) As Object
        Return Dtm(node).Parameter.Item(name).value
    End Function

    Private Function Field(ByVal c As Control, ByVal name As String) As Control
        Return c.Controls.Find(name, True)(0)
    End Function

    <Fact> Public Sub ParameterWindowKeepsAChangedValue()
        Dim device As IPACTwareProjectNode = Add(Add(Nothing, "standinbusmaster"), "standindevice")
        Dim wnd As KernelTestWindow = KernelTestWindow.Open(device, PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, "",
            Sub(c) Field(c, "SETPOINT").Text = "75")
        Assert.True(wnd.Unload())
        Assert.Equal(75.0, Value(device, "SETPOINT"))
        Assert.Equal(PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED, device.ChangeState)
    End Sub

    <Fact> Public Sub ConnectDownloadAndUploadReachTheDeviceSingleAndWithChildren()
        Dim master As IPACTwareProjectNode = Add(Nothing, "standinbusmaster")
        Dim device As IPACTwareProjectNode = Add(master, "standindevice")
        ' Connecting the device connects its bus master first.
        Assert.True(m_Kernel.Project.ConnectNode(device.id, False))
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, master.OnlineState)
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, device.OnlineState)
        Dtm(device).Parameter.Item("SETPOINT").value = 80.0
        Assert.True(CType(m_Kernel.Project, IPACTwareProject4).DownloadNode(device.id, False, False))
        Dtm(device).Parameter.Item("SETPOINT").value = 10.0
        Dtm(master).Parameter.Item("BAUDRATE").value = 9600
        Assert.True(CType(m_Kernel.Project, IPACTwareProject4).UploadNode(master.id, True, False))
        Assert.Equal(80.0, Value(device, "SETPOINT"))
        Assert.Equal(19200, Value(master, "BAUDRATE"))
        Assert.True(CType(m_Kernel.Project, IPACTwareProject4).DisconnectNode(master.id, False))
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, device.OnlineState)
    End Sub

    <Fact> Public Sub PropertiesOfANodeAndAboutOfACatalogueEntry()
        Dim master As IPACTwareProjectNode = Add(Nothing, "standinbusmaster")
        Assert.True(KernelTestWindow.Open(master, PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, "",
            Sub(c)
                Assert.Equal("Stand-in Devices", Field(c, "txtVendor").Text)
                Field(c, "txtDesc").Text = "Kessel 3"
            End Sub).Unload())
        Assert.Equal("Kessel 3", master.Comment)
        KernelTestWindow.Open(CType(Catalogue("standindevice"), IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "",
            Sub(c) Assert.Equal("StandInDTM.Device", Field(c, "txtComponent").Text))
    End Sub

    <Fact> Public Sub SavedProjectOpensAgainWithNodesParametersAndPersistentData()
        Dim file As String = IO.Path.Combine(m_Dir, "idl.PW3")
        Dim data As New KernelTestData
        Dim device As IPACTwareProjectNode = Add(Add(Nothing, "standinbusmaster"), "standindevice")
        Dtm(device).Parameter.Item("TAGNAME").value = "FT-101"
        Assert.True(device.SetPersistentData(data, "Messstelle 7"))
        Assert.True(CType(m_Kernel, IPACTwareAction).SaveProject(file))
        Assert.True(CType(m_Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO))
        Assert.True(CType(m_Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        Dim nodes As IPACTwareProjectNodeCollection = m_Kernel.Project.Collection
        device = Enumerable.Range(1, nodes.Count).Select(Function(i) nodes.Item(i)).First(Function(n) n.Tagname = "FT-101")
        Assert.Equal("standinbusmaster", device.Parents.Item(1).CatalogueObject.Name)
        Assert.Equal("Messstelle 7", device.GetPersistentData(data))
    End Sub

    <Fact> Public Sub RemovingANodeRemovesItsChildren()
        Dim master As IPACTwareProjectNode = Add(Nothing, "standinbusmaster")
        Add(master, "standindevice")
        Assert.True(m_Kernel.Project.RemoveProjectNode(master.id, Guid.NewGuid().ToString()))
        Assert.Equal(0, m_Kernel.Project.Collection.Count)
    End Sub

    <Fact> Public Sub ANodeGoesOnlyWhereItsProtocolIsOffered()
        Dim master As IPACTwareProjectNode = Add(Nothing, "standinbusmaster")
        Assert.Null(Add(Nothing, "standindevice"))
        Assert.Null(Add(Add(master, "standindevice"), "standinbusmaster"))
    End Sub

    <Fact> Public Sub CatalogueEntryComesBackFromItsBlob()
        Dim entry As IPACTwareCatalogueNode = Catalogue("standindevice")
        Dim copy As IPACTwareCatalogueNode = CType(entry.DeviceObject, IPACTwareDeviceInt).CreateCatalogueNodeFromBlob(CType(entry, IPACTwarePersistentData).GetData())
        Assert.Equal(entry.Name, copy.Name)
        Assert.Equal(entry.Vendor, copy.Vendor)
        Assert.Equal("STANDINBUS", copy.RequiredProtocols.Item(1).Id)
    End Sub

    <Fact> Public Sub ConnectAndCreateFailuresAreReported()
        Dim device As IPACTwareProjectNode = Add(Add(Nothing, "standinbusmaster"), "standindevice")
        ' The bus master is offline, so the device cannot be reached.
        Assert.False(CType(device, IPACTwareProjectNodeInt).Connect())
        Assert.Contains(m_UI.Messages, Function(m) m.Contains("not connected"))
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, device.OnlineState)
        ' A catalogue entry whose DTM cannot be created is listed but cannot be added.
        Assert.NotNull(Catalogue("standinmissing"))
        Assert.Null(Add(Nothing, "standinmissing"))
    End Sub
End Class
