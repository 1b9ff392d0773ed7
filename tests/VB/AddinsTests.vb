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
''' The program's start with the real frame (settings file, add-ins loaded from the registry) and a
''' kernel double that keeps errors, the project and the clipboard.
''' </summary>
Public Class AddinHost
    Public ReadOnly Frame As PWPO.clsUIKernel
    Public ReadOnly Kernel As Fake
    Public ReadOnly Items As New List(Of IPACTwareErrorDescriptor)
    Public Shared ModalAct As Action(Of Form)
    <ThreadStatic> Private Shared t_Closer As System.Windows.Forms.Timer
    <ThreadStatic> Private Shared t_Handled As HashSet(Of Form)
    Public ReadOnly ErrorSinks As New List(Of IPACTwareErrorhandlerEvents)
    Public Role As PACTwareEnumUserRole = PACTwareEnumUserRole.ID_USER_PLANNINGENGINEER
    Public SelectedProject As IPACTwareProjectNode
    Public SelectedClip As IPACTwareProjectNode
    Public ReadOnly ClipNodes As New List(Of IPACTwareProjectNode)
    Public ReadOnly ClipSinks As New List(Of IPACTwareProjectEvents)
    Public ReadOnly Pasted As New List(Of String)
    Public ReadOnly ProjectNodes As New Dictionary(Of String, IPACTwareProjectNode)

    Private Shared ReadOnly s_Hosts As New List(Of AddinHost)

    ''' <summary>Ends every program started (closing its windows) and leaves the windows closed for the next start.</summary>
    Public Shared Sub ExitAll()
        If t_Closer IsNot Nothing Then t_Closer.Dispose()
        t_Closer = Nothing
        For Each h In s_Hosts
            h.Frame.ExitProgram()
            h.Frame.MainWindow.Dispose()
        Next
        s_Hosts.Clear()
        For Each wnd In {"frmErrorMonitor", "frmClipboard"}
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", wnd, "0")
        Next
    End Sub

    Public Sub New(Optional dialogs As Boolean = False)
        Kernel = New Fake(GetType(IPACTwareKernelInt), GetType(IPACTwareKernel), GetType(IPACTwareErrorHandler), GetType(IPACTwareLog), GetType(IPACTwareAction))
        Kernel.Val("Initialise", True).Val("NewProject", True) _
          .On("IPACTwareErrorHandler.AddEventSink", Function(a) AddTo(ErrorSinks, a(0))) _
          .On("IPACTwareErrorHandler.RemoveEventSink", Function(a) ErrorSinks.Remove(CType(a(0), IPACTwareErrorhandlerEvents))) _
          .On("get_ErrorCount", Function(a) Items.Count) _
          .On("get_ErrorItem", Function(a) If(TypeOf a(0) Is String, Items.FirstOrDefault(Function(e) e.Id = CStr(a(0))), Items(CInt(a(0)) - 1))) _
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
        ' Loaded here first, so the add-ins the frame loads from the registry are these very classes.
        Dim mine As Type() = {GetType(PWErrorMsg.clsAddin), GetType(PWErrorMonitor.clsAddin), GetType(PWClipboard.clsAddin)}
        ApplyProgramSettings()
        ModalAct = Nothing
        If t_Closer Is Nothing Then
            t_Closer = New System.Windows.Forms.Timer With {.Interval = 50}
            t_Handled = New HashSet(Of Form)
            AddHandler t_Closer.Tick, AddressOf CloseModal
            t_Closer.Start()
        End If
        Frame = New PWPO.clsUIKernel(New PWPO.frmMain)
        s_Hosts.Add(Me)
        Assert.True(Frame.Start(CType(Kernel.Obj, IPACTwareKernelInt)))
        Frame.MainWindow.Show()
        If Not dialogs Then Parameter(0)
        ' Registered parts that are not here were reported at the start; the tests count their own errors.
        Items.Clear()
    End Sub

    Public ReadOnly Property Errors As IPACTwareErrorHandler
        Get
            Return CType(Kernel.Obj, IPACTwareErrorHandler)
        End Get
    End Property

    ''' <summary>A modal window of this thread (error dialog, details, message box) gets ModalAct, then is closed, so no test blocks.</summary>
    Private Shared Sub CloseModal(sender As Object, e As EventArgs)
        Dim frm = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not f.InvokeRequired AndAlso Not t_Handled.Contains(f))
        If frm Is Nothing Then Return
        t_Handled.Add(frm)
        ' Run outside the tick, so a dialog the act opens is handled too.
        frm.BeginInvoke(Sub()
                            If ModalAct IsNot Nothing Then ModalAct(frm)
                            If Not frm.IsDisposed AndAlso frm.Visible Then frm.Close()
                        End Sub)
    End Sub

    ''' <summary>The program parameter ShowDialogOnDeviceError.</summary>
    Public Sub Parameter(show As Integer)
        Frame.SetParameter("<PACTware xmlns=""x-schema:PWPOParameterSchema.xml""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""" & show & """/></Parameters></PACTware>")
    End Sub

    Public Function Addin(Of T)() As T
        Return Frame.Addins.OfType(Of T).Single()
    End Function

    ''' <summary>Clicks the add-in's View menu item as the frame does; gives the window's form.</summary>
    Public Function ViewClick(addin As IPACTwareAddinKernel) As Form
        Return TryCast(Frame.Item(Frame.MenuClick(addin, ViewItem(addin))), Form)
    End Function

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
    Private Function SetClip(n As Object) As Object
        SelectedClip = CType(n, IPACTwareProjectNode)
        Return Nothing
    End Function
    Private Function Notify(a As Action(Of IPACTwareErrorhandlerEvents)) As Object
        For Each s In ErrorSinks.ToList() : a(s) : Next
        Return Nothing
    End Function
    Private Function AddError(src As Object, desc As String) As Object
        Dim id = "E" & (Items.Count + 1)
        Items.Add(CType(New Fake(GetType(IPACTwareErrorDescriptor)).Val("get_Id", id).Val("get_Source", src) _
                   .Val("get_Description", desc).Val("get_TimeStamp", Date.Now).Obj, IPACTwareErrorDescriptor))
        Return Notify(Sub(s) s.OnAdd(id))
    End Function
    Private Function ClearErrors() As Object
        Items.Clear()
        Return Notify(Sub(s) s.OnClear())
    End Function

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

''' <summary>Each test starts with the windows closed at the last exit and ends the programs it started.</summary>
Public MustInherit Class AddinTestBase
    Implements IDisposable
    Public Sub New()
        AddinHost.ExitAll()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        AddinHost.ExitAll()
    End Sub
End Class

<Collection("Addins")> Public Class ErrorMsgTests
    Inherits AddinTestBase
    <Fact> Public Sub ErrorOpensModalDialogWithTextAndSource()
        Dim h As New AddinHost(True)
        Dim seen As New List(Of String)
        AddinHost.ModalAct = Sub(f) seen.AddRange({AddinHost.Find(Of Control)(f, "txtMsg").Text, AddinHost.Find(Of Control)(f, "lblSource").Text})
        h.Errors.Add(CType(AddinHost.Source("D1", "Pump"), IPACTwareDescriptor), "Overflow")
        Assert.Equal({"Overflow", "Pump"}, seen)
    End Sub

    <Fact> Public Sub IgnoredSourceNoSourceAndParameterSwitch()
        Dim h As New AddinHost(True)
        Dim seen As New List(Of String)
        AddinHost.ModalAct = Sub(f)
                         seen.Add(AddinHost.Find(Of Control)(f, "txtMsg").Text)
                         AddinHost.Find(Of CheckBox)(f, "chkError").Checked = True
                         AddinHost.Find(Of Button)(f, "btOK").PerformClick()
                     End Sub
        Dim src = CType(AddinHost.Source("D1", "Pump"), IPACTwareDescriptor)
        h.Errors.Add(src, "first")
        h.Errors.Add(src, "ignored")
        h.Errors.Add(Nothing, "no source")
        h.Parameter(0)
        h.Errors.Add(Nothing, "off")
        h.Parameter(1)
        h.Errors.Add(Nothing, "on")
        Assert.Equal({"first", "no source", "on"}, seen)
    End Sub
End Class

<Collection("Addins")> Public Class ErrorMonitorTests
    Inherits AddinTestBase

    <Fact> Public Sub ViewToggleListFlagAndOpenStateRestored()
        Dim h As New AddinHost
        Dim addin = h.Addin(Of PWErrorMonitor.clsAddin)()
        Assert.False(AddinHost.ViewItem(addin).Checked)
        Dim mon = h.ViewClick(addin)
        Assert.True(AddinHost.ViewItem(addin).Checked)
        h.Errors.Add(Nothing, "one") : h.Errors.Add(Nothing, "two")
        AddinHost.Pump()
        Dim ack = AddinHost.Find(Of Button)(mon, "btAcknowledge")
        Assert.True(ack.Enabled)
        Assert.Equal(Color.Red.ToArgb(), ack.BackColor.ToArgb())
        ack.PerformClick()
        AddinHost.Pump()
        Dim lsv = AddinHost.Find(Of ListView)(mon, "lsvData")
        Assert.Equal({"0002 two", "0001 one"}, lsv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(3).Text))
        Assert.False(ack.Enabled)
        ' Ending the program with the monitor open opens it at the next start.
        Assert.True(h.Frame.ExitProgram())
        Assert.True(AddinHost.ViewItem(New AddinHost().Addin(Of PWErrorMonitor.clsAddin)()).Checked)
    End Sub

    <Fact> Public Sub AcknowledgeClearCountsAndDetailsPrevNext()
        Dim h As New AddinHost
        Dim addin = h.Addin(Of PWErrorMonitor.clsAddin)()
        h.Errors.Add(Nothing, "one")
        Dim mon = h.ViewClick(addin)
        h.Errors.Add(Nothing, "two") : h.Errors.Add(Nothing, "three")
        AddinHost.Pump()
        Assert.Equal("3 Gerätefehler", AddinHost.Find(Of Label)(mon, "lblError").Text)
        Dim lsv = AddinHost.Find(Of ListView)(mon, "lsvData")
        AddinHost.Find(Of Button)(mon, "btAcknowledge").PerformClick()
        AddinHost.Pump()
        Assert.Equal(3, lsv.Items.Count)
        Assert.Equal("", AddinHost.Find(Of Label)(mon, "lblError").Text)
        ' The details dialog shows the selected row; Prev at the first row stays, Next moves on.
        lsv.Items(0).Selected = True
        Dim seen As New List(Of String)
        AddinHost.ModalAct = Sub(f)
                         Dim num = AddinHost.Find(Of Control)(f, "txtNumber")
                         seen.Add(num.Text)
                         AddinHost.Find(Of Button)(f, "btPrev").PerformClick() : seen.Add(num.Text)
                         AddinHost.Find(Of Button)(f, "btNext").PerformClick() : seen.Add(num.Text)
                     End Sub
        GetType(ListView).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lsv, {EventArgs.Empty})
        Assert.Equal({"0003", "0003", "0002"}, seen)
        AddinHost.Find(Of Button)(mon, "btClear").PerformClick()
        AddinHost.Pump()
        Assert.Equal(0, lsv.Items.Count)
        h.Frame.MenuClick(addin, AddinHost.ViewItem(addin))
        Assert.True(mon.IsDisposed)
        Assert.False(AddinHost.ViewItem(addin).Checked)
    End Sub
End Class

<Collection("Addins")> Public Class ClipboardTests
    Inherits AddinTestBase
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

    ''' <summary>A project node dragged onto the clipboard's tree.</summary>
    Private Shared Function Drop(clip As Form, id As String) As TreeView
        Dim tree = AddinHost.Find(Of TreeView)(clip, "treeProject")
        Dim e As New DragEventArgs(New DataObject(DataFormats.Text, id), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)
        GetType(TreeView).GetMethod("OnDragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, {e})
        AddinHost.Pump()
        Return tree
    End Function

    <Fact> Public Sub CopyNodeSeeTreePasteAndOpenStateRestored()
        Dim h As New AddinHost
        Dim addin = h.Addin(Of PWClipboard.clsAddin)()
        Dim clip = h.ViewClick(addin)
        Assert.True(AddinHost.ViewItem(addin).Checked)
        Dim gw = Node(h, "P1", "Gateway")
        Node(h, "P2", "B-Device", gw) : Node(h, "P3", "A-Device", gw)
        Dim root = Assert.Single(Drop(clip, "P1").Nodes.Cast(Of TreeNode))
        Assert.Equal({"A-Device", "B-Device"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("P1", h.SelectedClip.id)
        h.SelectedProject = Node(h, "T", "Target")
        AddinHost.Find(Of Button)(clip, "btPaste").PerformClick()
        Assert.Equal({"T<P1"}, h.Pasted)
        Assert.True(h.Frame.ExitProgram())
        Assert.True(AddinHost.ViewItem(New AddinHost().Addin(Of PWClipboard.clsAddin)()).Checked)
    End Sub

    <Fact> Public Sub PasteTargetRules()
        Dim h As New AddinHost
        Dim clip = h.ViewClick(h.Addin(Of PWClipboard.clsAddin)())
        Node(h, "P1", "Device")
        Dim tree = Drop(clip, "P1")
        ' No project node selected: Ctrl+V pastes at the top level.
        GetType(TreeView).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, {New KeyEventArgs(Keys.Control Or Keys.V)})
        ' A role below maintenance pastes nothing.
        h.Role = PACTwareEnumUserRole.ID_USER_OPERATOR
        AddinHost.Find(Of Button)(clip, "btPaste").PerformClick()
        Assert.Equal({"<P1"}, h.Pasted)
    End Sub
End Class
