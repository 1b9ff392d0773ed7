Imports PWID
Imports Microsoft.Win32
Imports System.Reflection

''' <summary>
''' A UI kernel without a user: message boxes are recorded and answered with Answer, a modal window
''' is handed to Modal (the test plays the user), async actions and GUI-thread calls run at once.
''' </summary>
Public Class KernelTestUI
    Implements IPACTwareUIKernel, IPACTwareUIKernel3, IPACTwareGUIThreadInvoker, IPACTwareWindowCollection

    Public Messages As New List(Of String)
    Public Answer As PACTwareEnumMessageReturn = PACTwareEnumMessageReturn.ID_MSGRC_OK
    Public Modal As Func(Of IPACTwareDescriptor, String, String)
    Private m_Sinks3 As New List(Of IPACTwareUIKernelEvents3)

    Public ReadOnly Property Language() As Integer Implements IPACTwareUIKernel.Language
        Get
            Return 1031
        End Get
    End Property
    Public Function AddEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.AddEventSink
        Return True
    End Function
    Public Function RemoveEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean Implements IPACTwareUIKernel.RemoveEventSink
        Return True
    End Function
    Public Function PACTwareKernel() As IPACTwareKernel Implements IPACTwareUIKernel.PACTwareKernel
        Return Nothing
    End Function
    Public Function ShowWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernel.ShowWindow
        Return ""
    End Function
    Public Function ShowModalWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareUIKernel.ShowModalWindow
        If Modal Is Nothing Then Return ""
        Return Modal(src, typinfo)
    End Function
    Public Function ShowMessageBox(ByVal src As IPACTwareDescriptor, ByVal message As String, ByVal Title As String, ByVal typ As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn Implements IPACTwareUIKernel.ShowMessageBox
        Messages.Add(message)
        Return Answer
    End Function
    Public Function ShowDeviceMenu(ByVal node As IPACTwareProjectNode) As String Implements IPACTwareUIKernel.ShowDeviceMenu
        Return ""
    End Function
    ''' <summary>The window loads (the source starts its work in OnLoad) and is open until it unloads.</summary>
    Public Function ShowProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String Implements IPACTwareUIKernel.ShowProgressWindow
        Dim wnd As New KernelTestWindow(src, Nothing)
        CType(src, IPACTwareWindowEvents).OnLoad(wnd)
        Return "1"
    End Function
    Public Function ShowNonModalProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String Implements IPACTwareUIKernel.ShowNonModalProgressWindow
        Return ShowProgressWindow(src, title)
    End Function

    Public Function AddEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.AddEventSink3
        m_Sinks3.Add(sink)
        Return True
    End Function
    Public Function RemoveEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean Implements IPACTwareUIKernel3.RemoveEventSink3
        Return m_Sinks3.Remove(sink)
    End Function
    Public Function ShowPlantNodeMenu(ByVal node As IPACTwarePlantNode3) As String Implements IPACTwareUIKernel3.ShowPlantNodeMenu
        Return ""
    End Function
    ''' <summary>Success only when every provider ends its action with success.</summary>
    Public Function StartAsyncAction(ByVal refid As String, ByVal title As String, ByVal actioncol As IPACTwareAsyncActionProviderCollection) As Boolean Implements IPACTwareUIKernel3.StartAsyncAction
        Dim ev As New KernelTestActionEvents
        For i As Integer = 1 To actioncol.Count
            actioncol.Item(i).StartAction(refid, ev)
        Next
        For Each sink As IPACTwareUIKernelEvents3 In m_Sinks3.ToArray()
            sink.OnStartAsyncAction(refid, ev.Success)
        Next
        Return True
    End Function

    Public Function BeginInvoke(ByVal dlgt As System.Delegate) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        Return BeginInvoke(dlgt, New Object() {})
    End Function
    Public Function BeginInvoke(ByVal dlgt As System.Delegate, ByVal ParamArray args As Object()) As IAsyncResult Implements IPACTwareGUIThreadInvoker.BeginInvoke
        dlgt.DynamicInvoke(args)
        Return Threading.Tasks.Task.FromResult(True)
    End Function
    Public Function Invoke(ByVal dlgt As System.Delegate) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return dlgt.DynamicInvoke()
    End Function
    Public Function Invoke(ByVal dlgt As System.Delegate, ByVal ParamArray args As Object()) As Object Implements IPACTwareGUIThreadInvoker.Invoke
        Return dlgt.DynamicInvoke(args)
    End Function

    Public Function AddWindowSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.AddEventSink
        Return True
    End Function
    Public Function RemoveWindowSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean Implements IPACTwareWindowCollection.RemoveEventSink
        Return True
    End Function
    Public Function Item(ByVal index As Object) As IPACTwareWindow Implements IPACTwareWindowCollection.Item
        Return Nothing
    End Function
    Public ReadOnly Property Count() As Integer Implements IPACTwareWindowCollection.Count
        Get
            Return 0
        End Get
    End Property
End Class

Public Class KernelTestActionEvents
    Implements IPACTwareAsyncActionEvents
    Public Success As Boolean = True
    Public Sub OnMessage(ByVal refid As String, ByVal message As String) Implements IPACTwareAsyncActionEvents.OnMessage
    End Sub
    Public Sub OnEndAction(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareAsyncActionEvents.OnEndAction
        Me.Success = Me.Success And success
    End Sub
End Class

''' <summary>The window a control lives in: a form (the controls set its Accept/Cancel buttons) that is never shown.</summary>
Public Class KernelTestWindow
    Inherits Form
    Implements IPACTwareWindow, IPACTwareControlEvents

    Public Unloaded As Boolean
    Private m_Source As IPACTwareDescriptor
    Private m_Ctrl As IPACTwareControl

    Public Sub New(ByVal src As IPACTwareDescriptor, ByVal ctrl As IPACTwareControl)
        m_Source = src
        m_Ctrl = ctrl
    End Sub
    Public Function AddEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.AddEventSink
        Return True
    End Function
    Public Function RemoveEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean Implements IPACTwareWindow.RemoveEventSink
        Return True
    End Function
    Public Sub ShowWnd() Implements IPACTwareWindow.Show
    End Sub
    Public Function Unload() As Boolean Implements IPACTwareWindow.Unload
        Dim events As IPACTwareWindowEvents = TryCast(m_Source, IPACTwareWindowEvents)
        If events IsNot Nothing AndAlso Not events.UnloadValid(Me) Then Return False
        If m_Ctrl IsNot Nothing AndAlso Not m_Ctrl.Unload() Then Return False
        Unloaded = True
        If events IsNot Nothing Then events.OnUnload(Me)
        Return True
    End Function
    Public ReadOnly Property Typ() As PACTwareEnumWindowTyp Implements IPACTwareWindow.Typ
        Get
            Return PACTwareEnumWindowTyp.ID_WINDOW_MODAL
        End Get
    End Property
    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IPACTwareWindow.Source
        Get
            Return m_Source
        End Get
    End Property
    Public ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType Implements IPACTwareWindow.UiTyp
    Public ReadOnly Property UiTypInfo() As String Implements IPACTwareWindow.UiTypInfo
    Public Property Caption() As String Implements IPACTwareWindow.Caption
    Public Property WndLanguage() As Integer Implements IPACTwareWindow.Language
    Public Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean Implements IPACTwareWindow.OnProgress
        Return True
    End Function
    Public Sub OnUnload() Implements IPACTwareControlEvents.OnUnload
    End Sub
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return "KernelTestWindow"
        End Get
    End Property
    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
    Public ReadOnly Property typ1() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ

    ''' <summary>
    ''' Opens the control the source names for typinfo in this window, loads it and lets play the
    ''' user; returns the window.
    ''' </summary>
    Public Shared Function Open(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String, ByVal user As Action(Of Control)) As KernelTestWindow
        Dim progid As String = CType(src, IPACTwareControlInformation).GetUserInterfaceProgId(uityp, typinfo)
        Dim asm As Assembly = src.GetType().Assembly
        Dim ctrl As Control = CType(asm.CreateInstance(asm.GetName().Name & "." & progid), Control)
        Dim wnd As New KernelTestWindow(src, CType(ctrl, IPACTwareControl))
        wnd.Controls.Add(ctrl)
        CType(ctrl, IPACTwareControl).Initialise(wnd, src, uityp, typinfo)
        GetType(UserControl).GetMethod("OnLoad", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctrl, New Object() {EventArgs.Empty})
        user(ctrl)
        Return wnd
    End Function

    ''' <summary>Runs a control's click handler, as a click on the button would.</summary>
    Public Shared Sub Click(ByVal ctrl As Control, ByVal handler As String, Optional ByVal button As String = Nothing)
        Dim sender As Object = If(button Is Nothing, Nothing, ctrl.Controls.Find(button, True)(0))
        ctrl.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).Invoke(ctrl, New Object() {sender, EventArgs.Empty})
    End Sub
End Class

''' <summary>Error handler and log sink.</summary>
Public Class KernelTestSink
    Implements IPACTwareDescriptor, IPACTwareErrorhandlerEvents, IPACTwareLogEvents
    Public Ids As New List(Of String)
    Public Sub OnAcknowledge() Implements IPACTwareErrorhandlerEvents.OnAcknowledge
    End Sub
    Public Sub OnAdd(ByVal id As String) Implements IPACTwareErrorhandlerEvents.OnAdd, IPACTwareLogEvents.OnAdd
        Ids.Add(id)
    End Sub
    Public Sub OnClear() Implements IPACTwareErrorhandlerEvents.OnClear, IPACTwareLogEvents.OnClear
    End Sub
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return "KernelTestSink"
        End Get
    End Property
    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
End Class

''' <summary>Persistent data of an add-in, kept in the project file by the database.</summary>
Public Class KernelTestData
    Implements IPACTwareDescriptor, IPACTwarePersistentData
    Public Data As String = ""
    Public ReadOnly Property Changed() As Boolean Implements IPACTwarePersistentData.Changed
    Public Function LockData() As Boolean Implements IPACTwarePersistentData.LockData
        Return True
    End Function
    Public Function UnlockData() As Boolean Implements IPACTwarePersistentData.UnlockData
        Return True
    End Function
    Public Function GetData() As String Implements IPACTwarePersistentData.GetData
        Return Data
    End Function
    Public Sub SetData(ByVal data As String) Implements IPACTwarePersistentData.SetData
        Me.Data = data
    End Sub
    Public ReadOnly Property ParentNode() As IPACTwareDescriptor Implements IPACTwarePersistentData.ParentNode
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return "{KERNELTEST-DATA}"
        End Get
    End Property
    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
End Class

''' <summary>A device object of the catalogue job: its scan delivers two catalogue nodes, whose blob is their name.</summary>
Public Class KernelTestDevice
    Implements IPACTwareDescriptor, IPACTwareDevice, IPACTwareDeviceInt
    Public Shared Scans As Integer
    Private m_Sink As IPACTwareDeviceEvents
    Public Function AddEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean Implements IPACTwareDevice.AddEventSink
        m_Sink = sink
        Return True
    End Function
    Public Function RemoveEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean Implements IPACTwareDevice.RemoveEventSink
        Return True
    End Function
    Public Function GetCatalogueNodes() As Boolean Implements IPACTwareDevice.GetCatalogueNodes
        Scans += 1
        m_Sink.OnGetCatalogueNodes(New KernelTestNodes(CreateCatalogueNodeFromBlob("Sensor A"), CreateCatalogueNodeFromBlob("Sensor B")))
        Return True
    End Function
    Public Function CreateNode(ByVal parent As IPACTwareProjectNode, ByVal clipboard As IPACTwareProjectNode, ByVal cataloguenode As IPACTwareCatalogueNode) As Boolean Implements IPACTwareDevice.CreateNode
        Return False
    End Function
    Public Function DeleteNode(ByVal node As IPACTwareProjectNode, ByVal deletepermanent As Boolean) As Boolean Implements IPACTwareDevice.DeleteNode
        Return False
    End Function
    Public Function MoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode) As Boolean Implements IPACTwareDevice.MoveNode
        Return False
    End Function
    Public Property Language() As Integer Implements IPACTwareDevice.Language
    Public Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean Implements IPACTwareDeviceInt.Initialise
        Return True
    End Function
    Public Sub Terminate() Implements IPACTwareDeviceInt.Terminate
    End Sub
    Public Function CreateNodeFromBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As Boolean Implements IPACTwareDeviceInt.CreateNodeFromBlob
        Return False
    End Function
    Public Function CreateCatalogueNodeFromBlob(ByVal data As String) As IPACTwareCatalogueNode Implements IPACTwareDeviceInt.CreateCatalogueNodeFromBlob
        Return New KernelTestCatalogueNode With {.Name = data, .DeviceObject = Me}
    End Function
    Public Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As String Implements IPACTwareDeviceInt.CreateNodeFromClipboardBlob
        Return ""
    End Function
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return "{KERNELTEST-DEVICE}"
        End Get
    End Property
    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
End Class

Public Class KernelTestNodes
    Implements IPACTwareCatalogueNodeCollection
    Private m_Nodes As IPACTwareCatalogueNode()
    Public Sub New(ByVal ParamArray nodes As IPACTwareCatalogueNode())
        m_Nodes = nodes
    End Sub
    Public ReadOnly Property Count() As Integer Implements IPACTwareCatalogueNodeCollection.Count
        Get
            Return m_Nodes.Length
        End Get
    End Property
    Public Function Item(ByVal index As Object) As IPACTwareCatalogueNode Implements IPACTwareCatalogueNodeCollection.Item
        Return m_Nodes(CInt(index) - 1)
    End Function
End Class

Public Class KernelTestCatalogueNode
    Implements IPACTwareDescriptor, IPACTwareCatalogueNode, IPACTwarePersistentData
    Public Function AddEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean Implements IPACTwareCatalogueNode.AddEventSink
        Return True
    End Function
    Public Function RemoveEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean Implements IPACTwareCatalogueNode.RemoveEventSink
        Return True
    End Function
    Public Property Name() As String Implements IPACTwareCatalogueNode.Name
    Public ReadOnly Property Description() As String Implements IPACTwareCatalogueNode.Description
    Public ReadOnly Property Vendor() As String Implements IPACTwareCatalogueNode.Vendor
    Public ReadOnly Property DeviceTypeid() As String Implements IPACTwareCatalogueNode.DeviceTypeid
    Public ReadOnly Property Group() As String Implements IPACTwareCatalogueNode.Group
    Public ReadOnly Property SupportedProtocols() As IPACTwareProtocolCollection Implements IPACTwareCatalogueNode.SupportedProtocols
    Public ReadOnly Property RequiredProtocols() As IPACTwareProtocolCollection Implements IPACTwareCatalogueNode.RequiredProtocols
    Public ReadOnly Property Icon() As Icon Implements IPACTwareCatalogueNode.Icon
    Public Property Language() As Integer Implements IPACTwareCatalogueNode.Language
    Public Property DeviceObject() As IPACTwareDevice Implements IPACTwareCatalogueNode.DeviceObject
    Public Property Visible() As Boolean Implements IPACTwareCatalogueNode.Visible
    Public ReadOnly Property PrivateNode() As Boolean Implements IPACTwareCatalogueNode.PrivateNode
    Public Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean Implements IPACTwareCatalogueNode.SetPersistentData
        Return False
    End Function
    Public Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String Implements IPACTwareCatalogueNode.GetPersistentData
        Return ""
    End Function
    Public Function UseCaseSupported(ByVal usecase As PACTwareEnumDeviceUseCase) As Boolean Implements IPACTwareCatalogueNode.UseCaseSupported
        Return False
    End Function
    Public ReadOnly Property Changed() As Boolean Implements IPACTwarePersistentData.Changed
    Public Function LockData() As Boolean Implements IPACTwarePersistentData.LockData
        Return True
    End Function
    Public Function UnlockData() As Boolean Implements IPACTwarePersistentData.UnlockData
        Return True
    End Function
    Public Function GetData() As String Implements IPACTwarePersistentData.GetData
        Return Name
    End Function
    Public Sub SetData(ByVal data As String) Implements IPACTwarePersistentData.SetData
    End Sub
    Public ReadOnly Property ParentNode() As IPACTwareDescriptor Implements IPACTwarePersistentData.ParentNode
    Public ReadOnly Property id() As String Implements IPACTwareDescriptor.id
        Get
            Return "cat:" & Name
        End Get
    End Property
    Public ReadOnly Property version() As String Implements IPACTwareDescriptor.version
    Public ReadOnly Property typ() As PACTwareEnumObjectTyp Implements IPACTwareDescriptor.typ
End Class

<CollectionDefinition("Kernel", DisableParallelization:=True)> Public Class KernelCollection
End Class

''' <summary>
''' The kernel (012) with its database (001) and user administration (007), loaded the way the
''' program loads them: registry PATH/OBJECT under HKLM\Software\PACTware\PACTware 3.5. The
''' collection runs alone, since it sets the program's registry entries.
''' </summary>
<Collection("Kernel")> Public Class KernelTests
    Implements IDisposable
    Public Const CREG As String = "Software\PACTware\PACTware 3.5\"
    Private m_UI As New KernelTestUI
    Private m_Kernel As PWBO.clsPWBO
    Private m_Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pwkernel" & Guid.NewGuid().ToString("N"))
    Private Shared m_Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        IO.Directory.CreateDirectory(m_Dir)
        SetReg("", "PATH", m_Bin)
        SetReg("PWDB", "PATH", IO.Path.Combine(m_Bin, "PWDB.dll"))
        SetReg("PWDB", "OBJECT", "clsPWDB")
        SetReg("PWUA", "PATH", IO.Path.Combine(m_Bin, "PWUA.dll"))
        SetReg("PWUA", "OBJECT", "clsPWUA")
        RegistryCleanup.DeleteKeyTree(CREG & "PWDO")
        SetReg("Users", "UserAvail", "1111")
        For i As Integer = 0 To 3
            SetReg("Users", "Password" & i, Encrypt("pw" & i))
        Next
        SetReg("Users", "Password4", "")
        IO.File.Delete(IO.Path.Combine(m_Bin, "PACTWARE.CAT"))
    End Sub

    ' Written the way the parts write and read them: Mono keeps one cache per spelling of a key
    ' path. The first value of each entry is kept for Dispose.
    Private m_Saved As New List(Of Object())
    Private Sub SetReg(ByVal key As String, ByVal name As String, ByVal value As String)
        If Not m_Saved.Exists(Function(e) e(0).Equals(key) AndAlso e(1).Equals(name)) Then
            m_Saved.Add(New Object() {key, name, PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, CREG, key, name, Nothing)})
        End If
        PWUtil3.clsRegistry.SetRegValue(Registry.LocalMachine, CREG, key, name, value)
    End Sub

    ''' <summary>Gives the program its own entries back (users and passwords, part paths).</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Saved.Reverse()
        For Each e As Object() In m_Saved
            If e(2) IsNot Nothing Then
                PWUtil3.clsRegistry.SetRegValue(Registry.LocalMachine, CREG, CStr(e(0)), CStr(e(1)), e(2))
            Else
                Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(If(CStr(e(0)) = "", CREG, CREG & "\" & CStr(e(0))), True)
                    If k IsNot Nothing Then k.DeleteValue(CStr(e(1)), False)
                End Using
            End If
        Next
        Registry.LocalMachine.DeleteSubKeyTree(CREG & "PWDO\KernelTest", False)
    End Sub

    Private Shared Function Encrypt(ByVal password As String) As String
        Return CStr(GetType(PWUA.clsPWUA).Assembly.GetType("PWUA.modEncryption").GetMethod("Encrypt").Invoke(Nothing, New Object() {password}))
    End Function

    ''' <summary>The login window: the user picks role index roleindex and tries the passwords in turn.</summary>
    Private Function Login(ByVal roleindex As Integer, ByVal ParamArray passwords As String()) As Func(Of IPACTwareDescriptor, String, String)
        Return Function(src, typinfo)
                   KernelTestWindow.Open(src, PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, typinfo,
                       Sub(c)
                           Dim dlg As PWUA.ctrlUserLogin = CType(c, PWUA.ctrlUserLogin)
                           dlg.cmbUser.SelectedIndex = roleindex
                           For Each pw As String In passwords
                               dlg.txtPassword.Text = pw
                               KernelTestWindow.Click(dlg, "btOk_Click")
                           Next
                       End Sub)
                   Return "1"
               End Function
    End Function

    Private Function Start(ByVal roleindex As Integer, ByVal ParamArray passwords As String()) As Boolean
        m_UI.Modal = Login(roleindex, passwords)
        m_Kernel = New PWBO.clsPWBO
        Return CType(m_Kernel, IPACTwareKernelInt).Initialise(m_UI)
    End Function

    <Fact> Public Sub LoginRefusesAWrongPasswordAndGivesTheRoleOfTheRightOne()
        Assert.True(Start(2, "falsch", "pw2"))
        Assert.Single(m_UI.Messages, Function(m) m.Contains("Passwort"))
        Assert.Equal(PACTwareEnumUserRole.ID_USER_MAINTENANCE, CType(m_Kernel, IPACTwareKernel).UserRole)
    End Sub

    <Fact> Public Sub LoginWithoutTheRightPasswordEndsTheStart()
        Assert.False(Start(0, "falsch"))
    End Sub

    <Fact> Public Sub RolesOfferedFollowUserAvailAndTheAdministratorPassword()
        SetReg("Users", "UserAvail", "0000")
        Assert.False(Start(0, "pw0"))
        Assert.Contains(m_UI.Messages, Function(m) m.Contains("Benutzerinformationen"))
        ' An administrator password that is stored empty logs in as administrator without a window.
        SetReg("Users", "Password4", Encrypt(""))
        Assert.True(Start(0))
        Assert.Equal(PACTwareEnumUserRole.ID_USER_ADMINISTRATOR, CType(m_Kernel, IPACTwareKernel).UserRole)
    End Sub

    <Fact> Public Sub UserAdministrationSavesRolesAndPasswordsForTheNextLogin()
        Assert.True(Start(3, "pw3"))
        KernelTestWindow.Open(CType(CType(m_Kernel, IPACTwareKernel).UserAuthentication, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_OPTIONS, "",
            Sub(c)
                CType(c.Controls.Find("chkUser0", True)(0), CheckBox).Checked = False
                ' The password window of role 1: both entries typed, then OK.
                Dim typing As EventHandler = Nothing
                typing = Sub(sender, e)
                             For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                 If f.GetType().Name = "frmUserChangePassword" Then
                                     RemoveHandler Application.Idle, typing
                                     f.Controls.Find("txtPassword0", True)(0).Text = "neu"
                                     f.Controls.Find("txtPassword1", True)(0).Text = "neu"
                                     KernelTestWindow.Click(f, "btOK_Click")
                                 End If
                             Next
                         End Sub
                AddHandler Application.Idle, typing
                KernelTestWindow.Click(c, "btPassword_Click", "btPassword1")
                KernelTestWindow.Click(c, "btOk_Click")
            End Sub)
        Assert.Equal("0111", PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, CREG, "Users", "UserAvail", ""))
        ' Role 0 is no longer offered, so index 0 is now role 1.
        Assert.False(Start(0, "pw1"))
        Assert.True(Start(0, "neu"))
        Assert.Equal(PACTwareEnumUserRole.ID_USER_OPERATOR, CType(m_Kernel, IPACTwareKernel).UserRole)
    End Sub

    <Fact> Public Sub ProjectSavedAsPW3OpensAgainWithItsPlantTreeAndPersistentData()
        Dim refid As String = ""
        Dim file As String = IO.Path.Combine(m_Dir, "plant.PW3")
        Dim data As New KernelTestData With {.Data = "Messstelle 7"}
        Assert.True(Start(3, "pw3"))
        Dim plant As IPACTwarePlant3 = CType(m_Kernel, IPACTwareKernel3).Plant
        Assert.True(plant.AddPlantNode(Nothing, Nothing, "Halle", Nothing, Nothing, refid))
        Assert.True(plant.AddPlantNode(plant.Collection.Item(1), Nothing, "Tank", Nothing, Nothing, refid))
        CType(m_Kernel, IPACTwareKernel).Database.AddPersistentObject(data)
        Assert.True(CType(m_Kernel, IPACTwareAction).SaveProject(file))
        Assert.False(plant.Changed)
        data.Data = ""
        Assert.True(CType(m_Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO))
        Assert.Equal(0, CType(m_Kernel, IPACTwareKernel3).Plant.Collection.Count)

        Assert.True(CType(m_Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        plant = CType(m_Kernel, IPACTwareKernel3).Plant
        Assert.Equal(file, CType(m_Kernel, IPACTwareKernel).Project.Name)
        Assert.Equal(2, plant.Collection.Count)
        Dim tank As IPACTwarePlantNode3 = If(plant.Collection.Item(1).Caption = "Tank", plant.Collection.Item(1), plant.Collection.Item(2))
        Assert.Equal("Halle", tank.Parent.Caption)
        Assert.Equal(1, tank.Parent.Children.Count)
        Assert.Equal("Messstelle 7", data.Data)
        Assert.Empty(m_UI.Messages.FindAll(Function(m) Not m.Contains("Gerätetreiber")))
    End Sub

    <Fact> Public Sub OpeningAMissingOrDamagedProjectFileFails()
        Dim file As String = IO.Path.Combine(m_Dir, "bad.PW3")
        Assert.True(Start(3, "pw3"))
        Dim open As Func(Of Boolean) = Function() CType(m_Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO) AndAlso CType(m_Kernel, IPACTwareKernel).Project.Name = file
        Assert.False(open())
        Assert.Contains(m_UI.Messages, Function(m) m.Contains("bad.PW3"))
        IO.File.WriteAllText(file, "<PACTwareProject><PACTware")
        Assert.False(open())
        ' A file of another version, and one written by another database.
        IO.File.WriteAllText(file, "<PACTwareProject><PACTware Version=""1"" CreatorId=""{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}""/><ProjectNodes/></PACTwareProject>")
        Assert.False(open())
        Assert.Contains(m_UI.Messages, Function(m) m.Contains("version"))
        IO.File.WriteAllText(file, "<PACTwareProject><PACTware Version=""2"" CreatorId=""{OTHER}""/><ProjectNodes/></PACTwareProject>")
        Assert.False(open())
        IO.File.WriteAllText(file, "<PACTwareProject><PACTware Version=""2"" CreatorId=""{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}""/><ProjectNodes/></PACTwareProject>")
        Assert.True(open())
    End Sub

    <Fact> Public Sub UnknownIdsAddAndRemoveNothing()
        Assert.True(Start(3, "pw3"))
        Dim project As IPACTwareProject = CType(m_Kernel, IPACTwareKernel).Project
        Assert.False(project.AddProjectNode("", "", "{UNKNOWN}", "r1"))
        Assert.False(project.AddProjectNode("{UNKNOWN}", "", "{UNKNOWN}", "r2"))
        Assert.False(project.RemoveProjectNode("{UNKNOWN}", "r3"))
        Assert.False(project.Changed)
    End Sub

    <Fact> Public Sub SaveDialogCancelKeepsTheProjectNoDropsTheChangesYesSavesThem()
        Dim refid As String = ""
        Dim file As String = IO.Path.Combine(m_Dir, "ask.PW3")
        Dim answer As String = ""
        Assert.True(Start(3, "pw3"))
        Dim action As IPACTwareAction = CType(m_Kernel, IPACTwareAction)
        Dim plant As IPACTwarePlant3 = CType(m_Kernel, IPACTwareKernel3).Plant
        Assert.True(action.SaveProject(file))
        m_UI.Modal = Function(src, typinfo)
                         KernelTestWindow.Open(src, PACTwareEnumUserinterfaceType.PW_FRM_PWPOWINDOW, typinfo, Sub(c) KernelTestWindow.Click(c, answer))
                         Return "1"
                     End Function
        plant.AddPlantNode(Nothing, Nothing, "Halle", Nothing, Nothing, refid)
        answer = "btCancel_Click"
        Assert.False(action.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Assert.Equal(1, plant.Collection.Count)
        ' No, then Yes to "really discard the changes?"
        answer = "btNo_Click"
        m_UI.Answer = PACTwareEnumMessageReturn.ID_MSGRC_YES
        Assert.True(action.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Assert.Equal(0, CType(m_Kernel, IPACTwareKernel3).Plant.Collection.Count)
        Assert.True(action.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        CType(m_Kernel, IPACTwareKernel3).Plant.AddPlantNode(Nothing, Nothing, "Tank", Nothing, Nothing, refid)
        answer = "btYes_Click"
        Assert.True(action.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Assert.Contains("Tank", IO.File.ReadAllText(file))
    End Sub

    <Fact> Public Sub CatalogueIsScannedFromTheDeviceObjectsSavedAndLoadedAtTheNextStart()
        Dim cat As String = IO.Path.Combine(m_Bin, "PACTWARE.CAT")
        SetReg("PWDO\KernelTest", "PATH", GetType(KernelTestDevice).Assembly.Location)
        SetReg("PWDO\KernelTest", "OBJECT", "KernelTestDevice")
        KernelTestDevice.Scans = 0
        Assert.True(Start(3, "pw3"))
        Assert.Equal(1, KernelTestDevice.Scans)
        Assert.Equal(2, CType(m_Kernel, IPACTwareKernel).Catalogue.Count)
        Assert.Contains("Sensor B", IO.File.ReadAllText(cat))
        Assert.True(Start(3, "pw3"))
        Assert.Equal(1, KernelTestDevice.Scans)
        Assert.Equal("Sensor B", CType(m_Kernel, IPACTwareKernel).Catalogue.Item(2).Name)
        ' A damaged catalogue file is scanned again.
        IO.File.WriteAllText(cat, "<PACTwareCatalogue>")
        Assert.True(Start(3, "pw3"))
        Assert.Equal(2, KernelTestDevice.Scans)
        Assert.Equal(2, CType(m_Kernel, IPACTwareKernel).Catalogue.Count)
    End Sub

    <Fact> Public Sub ErrorsAndLogEntriesReachTheirSinks()
        Dim sink As New KernelTestSink
        Dim refid As String = ""
        Assert.True(Start(3, "pw3"))
        Dim errors As IPACTwareErrorHandler = CType(m_Kernel, IPACTwareErrorHandler)
        Dim log As IPACTwareLog = CType(m_Kernel, IPACTwareLog)
        Assert.True(errors.AddEventSink(sink))
        ' A failure inside the kernel goes to the error handler, not to a message box.
        CType(m_Kernel, IPACTwareKernel3).Plant.MovePlantNode(Nothing, Nothing, Nothing, refid)
        Assert.Single(sink.Ids)
        Assert.Contains("MovePlantNode", errors.ErrorItem(sink.Ids(0)).Description)
        Dim logsink As New KernelTestSink
        Assert.True(log.AddEventSink(logsink))
        log.Add(sink, PACTwareEnumLogTyp.ID_LOG_WARNING, "Eintrag")
        Assert.Equal("Eintrag", log.LogItem(logsink.Ids.Last()).Description)
        Assert.Single(sink.Ids)
        Assert.Empty(m_UI.Messages.FindAll(Function(m) Not m.Contains("Gerätetreiber")))
    End Sub
End Class
