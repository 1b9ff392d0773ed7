Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports PWID

''' <summary>
''' Test double for an object the program hands in: a call is answered by the handler named
''' "Interface.Member" or "Member" (properties as get_X / set_X), else by a default value.
''' </summary>
Public Class Fake
    Inherits RealProxy
    Implements IRemotingTypeInfo
    Private ReadOnly m_Types As Type()
    Private ReadOnly m_Handlers As New Dictionary(Of String, Func(Of Object(), Object))
    Public ReadOnly Calls As New List(Of String)

    Public Sub New(ParamArray types As Type())
        MyBase.New(types(0))
        m_Types = types
    End Sub
    Public Function [On](name As String, h As Func(Of Object(), Object)) As Fake
        m_Handlers(name) = h
        Return Me
    End Function
    Public Function Val(name As String, v As Object) As Fake
        Return [On](name, Function(a) v)
    End Function
    Public ReadOnly Property Obj As Object
        Get
            Return GetTransparentProxy()
        End Get
    End Property
    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim m = CType(msg, IMethodCallMessage)
        Dim h As Func(Of Object(), Object) = Nothing
        Dim ret As Object = Nothing
        Calls.Add(m.MethodName)
        If m_Handlers.TryGetValue(m.MethodBase.DeclaringType.Name & "." & m.MethodName, h) OrElse m_Handlers.TryGetValue(m.MethodName, h) Then ret = h(m.Args)
        Dim rt = CType(m.MethodBase, Reflection.MethodInfo).ReturnType
        If ret Is Nothing AndAlso rt.IsValueType AndAlso rt IsNot GetType(Void) Then ret = Activator.CreateInstance(rt)
        Return New ReturnMessage(ret, Nothing, 0, m.LogicalCallContext, m)
    End Function
    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName
    Public Function CanCastTo(t As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return m_Types.Any(Function(x) t.IsAssignableFrom(x))
    End Function
End Class

''' <summary>
''' Stands in for the frame and the kernel: the UI kernel builds the control an add-in names and
''' hands it a window (modal windows are not run modally); the kernel keeps errors and the clipboard.
''' </summary>
Public Class AddinHost
    Public ReadOnly Ui As Fake
    Public ReadOnly Kernel As Fake
    Public ReadOnly Shown As New List(Of Control)
    Public ReadOnly Windows As New Dictionary(Of String, Object)
    Public ReadOnly Errors As New List(Of IPACTwareErrorDescriptor)
    Public ReadOnly ErrorSinks As New List(Of IPACTwareErrorhandlerEvents)
    Public ParamSink As IPACTwareProgramParameterEvents
    Public Role As PACTwareEnumUserRole = PACTwareEnumUserRole.ID_USER_PLANNINGENGINEER
    Public SelectedProject As IPACTwareProjectNode
    Public SelectedClip As IPACTwareProjectNode
    Public ReadOnly ClipNodes As New List(Of IPACTwareProjectNode)
    Public ReadOnly ClipSinks As New List(Of IPACTwareProjectEvents)
    Public ReadOnly Pasted As New List(Of String)
    Public ReadOnly ProjectNodes As New Dictionary(Of String, IPACTwareProjectNode)

    Public Sub New()
        Ui = New Fake(GetType(IPACTwareUIKernel), GetType(IPACTwareProgramParameter), GetType(IPACTwareWindowCollection))
        Kernel = New Fake(GetType(IPACTwareKernel), GetType(IPACTwareErrorHandler), GetType(IPACTwareLog))
        Ui.Val("PACTwareKernel", Kernel.Obj).Val("get_Language", 1031) _
          .On("ShowWindow", Function(a) Show(a(0), CType(a(1), PACTwareEnumUserinterfaceType), CStr(a(2)))) _
          .On("ShowModalWindow", Function(a) Show(a(0), CType(a(1), PACTwareEnumUserinterfaceType), CStr(a(2)))) _
          .On("IPACTwareProgramParameter.AddEventSink", Function(a) SetParamSink(a(0))) _
          .On("IPACTwareWindowCollection.Item", Function(a) Windows(CStr(a(0))))
        Kernel.On("IPACTwareErrorHandler.AddEventSink", Function(a) AddTo(ErrorSinks, a(0))) _
          .On("IPACTwareErrorHandler.RemoveEventSink", Function(a) ErrorSinks.Remove(CType(a(0), IPACTwareErrorhandlerEvents))) _
          .On("get_ErrorCount", Function(a) Errors.Count) _
          .On("get_ErrorItem", Function(a) If(TypeOf a(0) Is String, Errors.FirstOrDefault(Function(e) e.Id = CStr(a(0))), Errors(CInt(a(0)) - 1))) _
          .On("IPACTwareErrorHandler.Add", Function(a) AddError(a(0), CStr(a(1)))) _
          .On("Acknowledge", Function(a) Notify(Sub(s) s.OnAcknowledge())) _
          .On("IPACTwareErrorHandler.Clear", Function(a) ClearErrors()) _
          .On("get_UserRole", Function(a) Role) _
          .On("get_SelectedProjectNode", Function(a) SelectedProject) _
          .On("get_SelectedClipboardNode", Function(a) SelectedClip) _
          .On("set_SelectedClipboardNode", Function(a) SetClip(a(0))) _
          .Val("Clipboard", NewClipboard().Obj) _
          .Val("Project", New Fake(GetType(IPACTwareProject)).On("GetProjectNode", Function(a) ProjectNodes(CStr(a(0)))) _
                              .On("AddProjectNode", Function(a) AddTo(Pasted, a(0) & "<" & a(1))).Obj)
    End Sub

    Private Function NewClipboard() As Fake
        Dim clipcol = New Fake(GetType(IPACTwareProjectNodeCollection)).On("get_Count", Function(a) ClipNodes.Count) _
                         .On("Item", Function(a) ClipNodes(CInt(a(0)) - 1))
        Return New Fake(GetType(IPACTwareProject), GetType(IPACTwareProjectInt)) _
          .On("IPACTwareProject.AddEventSink", Function(a) AddTo(ClipSinks, a(0))) _
          .Val("get_Collection", clipcol.Obj) _
          .On("GetProjectNode", Function(a) ClipNodes.First(Function(n) n.id = CStr(a(0)))) _
          .On("IPACTwareProjectInt.AddProjectNode", Function(a) CopyToClipboard(CType(a(0), IPACTwareProjectNode)))
    End Function

    ''' <summary>The kernel's copy: the node and its children, each announced to the clipboard's sinks.</summary>
    Private Function CopyToClipboard(node As IPACTwareProjectNode) As Boolean
        For Each n In {node}.Concat(Enumerable.Range(1, node.Childs.Count).Select(Function(i) node.Childs.Item(i)))
            ClipNodes.Add(n)
            For Each s In ClipSinks : s.OnAddProjectNode("", n.id) : Next
        Next
        Return True
    End Function

    Private Function AddTo(Of T)(list As List(Of T), item As Object) As Boolean
        list.Add(CType(item, T))
        Return True
    End Function
    Private Function SetParamSink(sink As Object) As Boolean
        ParamSink = CType(sink, IPACTwareProgramParameterEvents)
        Return True
    End Function
    Private Function SetClip(n As Object) As Object
        SelectedClip = CType(n, IPACTwareProjectNode)
        Return Nothing
    End Function
    Private Function Notify(a As Action(Of IPACTwareErrorhandlerEvents)) As Object
        For Each s In ErrorSinks.ToList() : a(s) : Next
        Return Nothing
    End Function
    Private Function AddError(src As Object, desc As String) As Object
        Dim id = "E" & (Errors.Count + 1)
        Errors.Add(CType(New Fake(GetType(IPACTwareErrorDescriptor)).Val("get_Id", id).Val("get_Source", src) _
                   .Val("get_Description", desc).Val("get_TimeStamp", Date.Now).Obj, IPACTwareErrorDescriptor))
        Return Notify(Sub(s) s.OnAdd(id))
    End Function
    Private Function ClearErrors() As Object
        Errors.Clear()
        Return Notify(Sub(s) s.OnClear())
    End Function

    ''' <summary>What the frame does for ShowWindow / ShowModalWindow.</summary>
    Public Function Show(src As Object, typ As PACTwareEnumUserinterfaceType, typinfo As String) As String
        Dim progid = CType(src, IPACTwareControlInformation).GetUserInterfaceProgId(typ, typinfo)
        If progid = "" Then Return ""
        Dim ctrl = CType(Activator.CreateInstance(src.GetType().Assembly.GetType(src.GetType().Namespace & "." & progid)), Control)
        Dim frm As New Form
        frm.Controls.Add(ctrl)
        frm.Show()
        Dim id = "W" & (Shown.Count + 1)
        Dim wnd = New Fake(GetType(IPACTwareWindow), GetType(IPACTwareControlEvents)).Val("get_id", id) _
            .On("Unload", Function(a) CloseWindow(id, ctrl, frm))
        Windows(id) = wnd.Obj
        Shown.Add(ctrl)
        ctrl.Tag = CType(ctrl, IPACTwareControl).Initialise(CType(wnd.Obj, IPACTwareControlEvents), CType(src, IPACTwareDescriptor), typ, typinfo)
        Return id
    End Function
    Private Function CloseWindow(id As String, ctrl As Control, frm As Form) As Boolean
        Windows.Remove(id)
        CType(ctrl, IPACTwareControl).Unload()
        frm.Dispose()
        Return True
    End Function

    ''' <summary>What the frame does when a menu item of an add-in is clicked.</summary>
    Public Sub Click(addin As IPACTwareAddinKernel, item As IPACTwareMenuItem)
        If Show(addin, item.UiTyp, item.UiTypInfo) = "" Then addin.StartApplication(item.UiTyp, item.UiTypInfo)
    End Sub
    Public Shared Function ViewItem(addin As IPACTwareAddinKernel) As IPACTwareMenuItem
        Return addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing).Item(1)
    End Function

    Public Shared Function Source(id As String, name As String) As Object
        Return New Fake(GetType(IPACTwareDescriptor), GetType(IPACTwareInfomation)).Val("get_id", id).Val("get_Name", name).Obj
    End Function
    Public Shared Function Find(Of T As Control)(c As Control, name As String) As T
        Return CType(c.Controls.Find(name, True)(0), T)
    End Function
    Public Shared Sub Pump()
        For i = 1 To 5 : Application.DoEvents() : Next
    End Sub
End Class

<Collection("Addins")> Public Class ErrorMsgTests
    Private Shared Function Start(h As AddinHost) As PWErrorMsg.clsAddin
        Dim addin As New PWErrorMsg.clsAddin
        Assert.True(addin.Initialise(CType(h.Ui.Obj, IPACTwareUIKernel)))
        Return addin
    End Function

    <Fact> Public Sub ErrorOpensDialogWithTextAndSource()
        Dim h As New AddinHost
        Start(h)
        CType(h.Kernel.Obj, IPACTwareErrorHandler).Add(CType(AddinHost.Source("D1", "Pump"), IPACTwareDescriptor), "Overflow")
        Dim dlg = Assert.Single(h.Shown)
        Assert.True(CBool(dlg.Tag))
        Assert.Equal("Overflow", AddinHost.Find(Of Control)(dlg, "txtMsg").Text)
        Assert.Equal("Pump", AddinHost.Find(Of Label)(dlg, "lblSource").Text)
    End Sub

    <Fact> Public Sub IgnoredSourceNoSourceAndParameterSwitch()
        Dim h As New AddinHost
        Start(h)
        Dim eh = CType(h.Kernel.Obj, IPACTwareErrorHandler)
        Dim src = CType(AddinHost.Source("D1", "Pump"), IPACTwareDescriptor)
        eh.Add(src, "first")
        AddinHost.Find(Of CheckBox)(h.Shown(0), "chkError").Checked = True
        AddinHost.Find(Of Button)(h.Shown(0), "btOK").PerformClick()
        Assert.Empty(h.Windows)
        eh.Add(src, "ignored")
        Assert.Single(h.Shown)
        ' An error without a source still opens a working dialog.
        eh.Add(Nothing, "no source")
        Assert.True(CBool(h.Shown(1).Tag))
        Assert.Equal("no source", AddinHost.Find(Of Control)(h.Shown(1), "txtMsg").Text)
        Const xml = "<PACTware xmlns=""urn:pw""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""{0}""/></Parameters></PACTware>"
        h.ParamSink.OnSetParameter(String.Format(xml, 0))
        eh.Add(Nothing, "off")
        Assert.Equal(2, h.Shown.Count)
        h.ParamSink.OnSetParameter(String.Format(xml, 1))
        eh.Add(Nothing, "on")
        Assert.Equal(3, h.Shown.Count)
    End Sub
End Class

<Collection("Addins")> Public Class ErrorMonitorTests
    Private Shared Function Start(h As AddinHost) As PWErrorMonitor.clsAddin
        Dim addin As New PWErrorMonitor.clsAddin
        Assert.True(addin.Initialise(CType(h.Ui.Obj, IPACTwareUIKernel)))
        addin.OnInitialisedFinished()
        Return addin
    End Function

    <Fact> Public Sub ViewToggleListFlagAndOpenStateRestored()
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmErrorMonitor", "0")
        Dim h As New AddinHost
        Dim addin = Start(h)
        Assert.Empty(h.Shown)
        h.Click(addin, AddinHost.ViewItem(addin))
        Dim mon = Assert.Single(h.Shown)
        Assert.True(AddinHost.ViewItem(addin).Checked)
        Dim eh = CType(h.Kernel.Obj, IPACTwareErrorHandler)
        eh.Add(Nothing, "one") : eh.Add(Nothing, "two")
        AddinHost.Pump()
        Dim ack = AddinHost.Find(Of Button)(mon, "btAcknowledge")
        Assert.True(ack.Enabled)
        Assert.Equal(Color.Red.ToArgb(), ack.BackColor.ToArgb())
        ack.PerformClick()
        AddinHost.Pump()
        Dim lsv = AddinHost.Find(Of ListView)(mon, "lsvData")
        Assert.Equal({"0002 two", "0001 one"}, lsv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(3).Text))
        Assert.False(ack.Enabled)
        ' Closing the program with the monitor open reopens it at the next start.
        addin.Unload()
        Dim h2 As New AddinHost
        Start(h2)
        Assert.Single(h2.Shown)
    End Sub

    <Fact> Public Sub AcknowledgeClearCountsAndDetailsPrevNext()
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmErrorMonitor", "0")
        Dim h As New AddinHost
        Dim addin = Start(h)
        Dim eh = CType(h.Kernel.Obj, IPACTwareErrorHandler)
        eh.Add(Nothing, "one")
        h.Click(addin, AddinHost.ViewItem(addin))
        Dim mon = h.Shown.Last
        eh.Add(Nothing, "two") : eh.Add(Nothing, "three")
        AddinHost.Pump()
        Assert.Equal("3 Gerätefehler", AddinHost.Find(Of Label)(mon, "lblError").Text)
        Dim lsv = AddinHost.Find(Of ListView)(mon, "lsvData")
        AddinHost.Find(Of Button)(mon, "btAcknowledge").PerformClick()
        AddinHost.Pump()
        Assert.Equal(3, lsv.Items.Count)
        Assert.Equal("", AddinHost.Find(Of Label)(mon, "lblError").Text)
        ' The details dialog shows the selected row; Next moves on, Prev at the first row stays.
        lsv.Items(0).Selected = True
        Dim seen As New List(Of String)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim frm = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = "frmErrorProperties")
                               If frm Is Nothing Then Return
                               t.Stop()
                               Dim num = AddinHost.Find(Of Control)(frm, "txtNumber")
                               seen.Add(num.Text)
                               AddinHost.Find(Of Button)(frm, "btPrev").PerformClick() : seen.Add(num.Text)
                               AddinHost.Find(Of Button)(frm, "btNext").PerformClick() : seen.Add(num.Text)
                               frm.Close()
                           End Sub
        t.Start()
        GetType(ListView).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lsv, {EventArgs.Empty})
        Assert.Equal({"0003", "0003", "0002"}, seen)
        AddinHost.Find(Of Button)(mon, "btClear").PerformClick()
        AddinHost.Pump()
        Assert.Equal(0, lsv.Items.Count)
        addin.StartApplication(AddinHost.ViewItem(addin).UiTyp, AddinHost.ViewItem(addin).UiTypInfo)
        Assert.Empty(h.Windows)
        Assert.False(AddinHost.ViewItem(addin).Checked)
    End Sub
End Class

<Collection("Addins")> Public Class ClipboardTests
    Private ReadOnly m_Kids As New Dictionary(Of String, List(Of IPACTwareProjectNode))

    Private Function Node(h As AddinHost, id As String, caption As String, Optional parent As IPACTwareProjectNode = Nothing) As IPACTwareProjectNode
        Dim none = New Fake(GetType(IPACTwareProtocolCollection)).Obj
        Dim cat = New Fake(GetType(IPACTwareCatalogueNode)).Val("UseCaseSupported", True).Val("get_Name", caption) _
                     .Val("get_RequiredProtocols", none).Val("get_SupportedProtocols", none).Obj
        Dim kids As New List(Of IPACTwareProjectNode)
        Dim ups = New List(Of IPACTwareProjectNode)({parent}).Where(Function(p) p IsNot Nothing).ToList()
        Dim n = CType(New Fake(GetType(IPACTwareProjectNode)).Val("get_id", id).Val("get_Caption", caption).Val("get_Visible", True) _
                   .Val("get_CatalogueObject", cat).Val("get_Typ", PACTwareEnumProjectNodeTyp.ID_DEVICE) _
                   .Val("get_Parents", New Fake(GetType(IPACTwareProjectNodeCollection)).On("get_Count", Function(a) ups.Count).On("Item", Function(a) ups(CInt(a(0)) - 1)).Obj) _
                   .Val("get_Childs", New Fake(GetType(IPACTwareProjectNodeCollection)).On("get_Count", Function(a) kids.Count).On("Item", Function(a) kids(CInt(a(0)) - 1)).Obj).Obj, IPACTwareProjectNode)
        m_Kids(id) = kids
        If parent IsNot Nothing Then m_Kids(parent.id).Add(n)
        h.ProjectNodes(id) = n
        Return n
    End Function

    Private Function Open(h As AddinHost, ByRef addin As PWClipboard.clsAddin) As Control
        addin = New PWClipboard.clsAddin
        Assert.True(addin.Initialise(CType(h.Ui.Obj, IPACTwareUIKernel)))
        addin.OnInitialisedFinished()
        If h.Shown.Count = 0 Then h.Click(addin, AddinHost.ViewItem(addin))
        Return h.Shown.Last
    End Function

    Private Sub Drop(clip As Control, id As String)
        Dim tree = AddinHost.Find(Of TreeView)(clip, "treeProject")
        Dim e As New DragEventArgs(New DataObject(DataFormats.Text, id), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)
        GetType(TreeView).GetMethod("OnDragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, {e})
        AddinHost.Pump()
    End Sub

    <Fact> Public Sub CopyNodeSeeTreePasteAndOpenStateRestored()
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmClipboard", "0")
        Dim h As New AddinHost
        Dim addin As PWClipboard.clsAddin = Nothing
        Dim clip = Open(h, addin)
        Assert.True(AddinHost.ViewItem(addin).Checked)
        Dim gw = Node(h, "P1", "Gateway")
        Node(h, "P2", "B-Device", gw) : Node(h, "P3", "A-Device", gw)
        Drop(clip, "P1")
        Dim tree = AddinHost.Find(Of TreeView)(clip, "treeProject")
        Dim root = Assert.Single(tree.Nodes.Cast(Of TreeNode))
        Assert.Equal({"A-Device", "B-Device"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("P1", h.SelectedClip.id)
        h.SelectedProject = Node(h, "T", "Target")
        AddinHost.Find(Of Button)(clip, "btPaste").PerformClick()
        Assert.Equal({"T<P1"}, h.Pasted)
        addin.Unload()
        Dim h2 As New AddinHost
        Open(h2, addin)
        Assert.Single(h2.Shown)
    End Sub

    <Fact> Public Sub PasteTargetRules()
        PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", "frmClipboard", "0")
        Dim h As New AddinHost
        Dim clip = Open(h, Nothing)
        Node(h, "P1", "Device")
        Drop(clip, "P1")
        Dim tree = AddinHost.Find(Of TreeView)(clip, "treeProject")
        Dim ctrlV = GetType(TreeView).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        ' No project node selected: pasted at the top level.
        ctrlV.Invoke(tree, {New KeyEventArgs(Keys.Control Or Keys.V)})
        ' A role below maintenance pastes nothing.
        h.Role = PACTwareEnumUserRole.ID_USER_OPERATOR
        AddinHost.Find(Of Button)(clip, "btPaste").PerformClick()
        Assert.Equal({"<P1"}, h.Pasted)
    End Sub
End Class
