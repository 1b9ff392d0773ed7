Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' The PW-IDL device object (013) in the program as its start joins it, driving the stand-in DTMs
''' (stubs/StandInDTM) of the catalogue: the user works on the project's devices through the
''' Device menu.
''' </summary>
<Collection("Kernel")> Public Class PWDOPWIDLTests
    Implements IDisposable
    Private ReadOnly m_Run As New ProgramRun

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
    End Sub

    Private Shared Function Dtm(ByVal node As IPACTwareProjectNode) As PACTwareDTM.PACTwareConfigDTM
        Return CType(node.ObjectPointer, PACTwareDTM.PACTwareConfigDTM)
    End Function

    ''' <summary>Selects the node, as a click on it in the project tree does, and clicks the Device menu's item.</summary>
    Private Sub DeviceMenu(ByVal node As IPACTwareProjectNode, ByVal ParamArray path As String())
        m_Run.Kernel.SelectedProjectNode = node
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, path)
    End Sub

    <Fact> Public Sub DeviceMenuConnectsDownloadsUploadsAndDisconnects()
        Dim master As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        Dim device As IPACTwareProjectNode = m_Run.AddNode("standindevice", master)
        ' Connecting the device connects its bus master first.
        DeviceMenu(device, "Connect")
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, master.OnlineState)
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, device.OnlineState)
        Dtm(device).Parameter.Item("SETPOINT").value = 80.0
        DeviceMenu(device, "Download")
        Dtm(device).Parameter.Item("SETPOINT").value = 10.0
        DeviceMenu(device, "Upload")
        Assert.Equal(80.0, Dtm(device).Parameter.Item("SETPOINT").value)
        DeviceMenu(master, "Disconnect")
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, device.OnlineState)
    End Sub

    <Fact> Public Sub OfflineParameterWindowKeepsAChangedValue()
        Dim device As IPACTwareProjectNode = m_Run.AddNode("standindevice", m_Run.AddNode("standinbusmaster"))
        DeviceMenu(device, "Offline Parameter")
        Dim wnd As Form = CType(m_Run.UI.Item(m_Run.UI.Count), Form)
        Find(Of Control)(wnd, "SETPOINT").Text = "75"
        wnd.Close()
        Pump()
        Assert.Equal(75.0, Dtm(device).Parameter.Item("SETPOINT").value)
        Assert.Equal(PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED, device.ChangeState)
    End Sub

    <Fact> Public Sub ADeviceGoesOnlyUnderItsBusMasterGoesWithItAndAnEntryWithoutItsDtmIsNotAdded()
        Dim master As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        Dim device As IPACTwareProjectNode = m_Run.AddNode("standindevice", master)
        Dim add As Func(Of IPACTwareProjectNode, String, Boolean) = Function(parent, name) m_Run.Kernel.Project.AddProjectNode(If(parent Is Nothing, "", CType(parent, IPACTwareDescriptor).id), "", CType(CatalogueEntry(m_Run.Kernel, name), IPACTwareDescriptor).id, Guid.NewGuid().ToString("B"))
        Dim added As Boolean = True
        Assert.Equal(1, Dialogs(Sub() added = add(device, "standinbusmaster")))
        Assert.False(added)
        Assert.True(m_Run.Kernel.Project.RemoveProjectNode(CType(master, IPACTwareDescriptor).id, Guid.NewGuid().ToString()))
        Assert.Equal(0, m_Run.Kernel.Project.Collection.Count)
        ' A catalogue entry whose DTM is not installed is listed after the next scan.
        Const CMISSING As String = "Software\PACTware Edition 2\Components\standinmissing"
        Try
            Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(CMISSING)
                k.SetValue("", "StandInDTM.Missing")
            End Using
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "Update device catalogue")
            Assert.NotNull(CatalogueEntry(m_Run.Kernel, "standinmissing"))
            ' The failure reaches the error dialog.
            Dim told As String = ""
            m_Run.Modal.Enqueue(Sub(f) told = Find(Of Control)(f, "txtMsg").Text)
            Assert.False(add(Nothing, "standinmissing"))
            Pump()
            Assert.NotEqual("", told)
            Assert.Equal(0, m_Run.Kernel.Project.Collection.Count)
        Finally
            RegistryCleanup.DeleteKeyTree(CMISSING)
        End Try
    End Sub
End Class
