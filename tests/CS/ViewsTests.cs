using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWID;
using Xunit;

/// <summary>Test double: a call is answered by the handler "Interface.Member" or "Member" (get_X / set_X), else a default.</summary>
public class Fake : RealProxy, IRemotingTypeInfo
{
    readonly Type[] m_Types;
    readonly Dictionary<string, Func<object[], object>> m_H = new Dictionary<string, Func<object[], object>>();
    public readonly List<string> Calls = new List<string>();
    public Fake(params Type[] types) : base(types[0]) { m_Types = types; }
    public Fake On(string name, Func<object[], object> h) { m_H[name] = h; return this; }
    public Fake Val(string name, object v) { return On(name, a => v); }
    public object Obj { get { return GetTransparentProxy(); } }
    public override IMessage Invoke(IMessage msg)
    {
        var m = (IMethodCallMessage)msg;
        Func<object[], object> h;
        object ret = null;
        Calls.Add(m.MethodName);
        var args = m.Args;
        if (m_H.TryGetValue(m.MethodBase.DeclaringType.Name + "." + m.MethodName, out h) || m_H.TryGetValue(m.MethodName, out h)) ret = h(args);
        var rt = ((MethodInfo)m.MethodBase).ReturnType;
        if (ret == null && rt.IsValueType && rt != typeof(void)) ret = Activator.CreateInstance(rt);
        return new ReturnMessage(ret, args, args.Length, m.LogicalCallContext, m);
    }
    public string TypeName { get; set; }
    public bool CanCastTo(Type t, object o) { return m_Types.Any(x => t.IsAssignableFrom(x)); }
}

public class Col : IPACTwareProjectNodeCollection
{
    public readonly List<IPACTwareProjectNode> L = new List<IPACTwareProjectNode>();
    public IPACTwareProjectNode Item(object i) { return i is int ? L[(int)i - 1] : L.FirstOrDefault(n => n.id == (string)i); }
    public int Count { get { return L.Count; } }
}

/// <summary>A project node as the kernel's: sinks are keyed by their descriptor id (a second sink with the same id is refused).</summary>
public class TNode : IPACTwareProjectNode, IPACTwareProjectNode3
{
    public string Id, Tag, Cap, Adr = "";
    public PACTwareEnumProjectNodeTyp NodeTyp = PACTwareEnumProjectNodeTyp.ID_DEVICE;
    public PACTwareEnumNodeOnlineState Online = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION;
    public IPACTwareCatalogueNode Cat;
    public readonly Col Par = new Col(), Kids = new Col();
    public readonly Dictionary<string, IPACTwareProjectNodeEvents> Sinks = new Dictionary<string, IPACTwareProjectNodeEvents>();
    public readonly List<IPACTwareProjectNodeEvents3> Sinks3 = new List<IPACTwareProjectNodeEvents3>();
    public readonly Dictionary<string, string> Data = new Dictionary<string, string>();
    public TNode(string id, string tag, TNode parent = null, IPACTwareCatalogueNode cat = null)
    {
        Id = id; Tag = tag; Cap = "Dev " + tag; Cat = cat ?? ViewHost.Catalogue("C" + id);
        if (parent != null) { Par.L.Add(parent); parent.Kids.L.Add(this); }
    }
    public bool AddEventSink(IPACTwareProjectNodeEvents s) { var k = ((IPACTwareDescriptor)s).id; if (Sinks.ContainsKey(k)) return false; Sinks[k] = s; return true; }
    public bool RemoveEventSink(IPACTwareProjectNodeEvents s) { return Sinks.Remove(((IPACTwareDescriptor)s).id); }
    public void SetOnline(PACTwareEnumNodeOnlineState s) { Online = s; foreach (var k in Sinks.Values.ToList()) k.OnOnlineState(this, s); }
    public IPACTwareProjectNodeCollection Parents { get { return Par; } }
    public IPACTwareProjectNodeCollection Childs { get { return Kids; } }
    public string Caption { get { return Cap; } }
    public string Tagname { get { return Tag; } }
    public DateTime CreationDate { get { return DateTime.Now; } }
    public DateTime ChangeDate { get { return DateTime.Now; } }
    public string Comment { get { return ""; } }
    public PACTwareEnumProjectNodeTyp Typ { get { return NodeTyp; } }
    public Icon Icon { get { return null; } }
    public bool Visible { get; set; } = true;
    public PACTwareEnumNodeChangeState ChangeState { get { return PACTwareEnumNodeChangeState.ID_PSTATE_UNKNOWN; } }
    public PACTwareEnumNodeOnlineState OnlineState { get { return Online; } }
    public IPACTwareCatalogueNode CatalogueObject { get { return Cat; } }
    public object ObjectPointer { get { return null; } }
    public bool Loaded { get { return true; } }
    public string GetPrintStream(PACTwareEnumUserinterfaceType type, string typinfo) { return ""; }
    public bool SetPersistentData(IPACTwareDescriptor d, string data) { Data[d.id] = data; return true; }
    public string GetPersistentData(IPACTwareDescriptor d) { string s; return Data.TryGetValue(d.id, out s) ? s : ""; }
    public bool ForceLoad() { return true; }
    public bool AddObjectCallbackObserver(object sink) { return true; }
    public bool RemoveObjectCallbackObserver(object sink) { return true; }
    public string id { get { return Id; } }
    public string version { get { return "1"; } }
    public PACTwareEnumObjectTyp typ { get { return PACTwareEnumObjectTyp.ID_PWPROJECTNODE; } }
    public bool AddEventSink3(IPACTwareProjectNodeEvents3 s) { Sinks3.Add(s); return true; }
    public bool RemoveEventSink3(IPACTwareProjectNodeEvents3 s) { return Sinks3.Remove(s); }
    public string Address { get { return Adr; } }
    public PACTwareEnumDeviceChangeState DeviceChangeState { get { return PACTwareEnumDeviceChangeState.ID_DSTATE_UNCHANGED; } }
    public PACTwareEnumProjectNodeState ProjectNodeState { get { return PACTwareEnumProjectNodeState.STATE_UP; } }
    public object GetObjectPointer() { return null; }
    public bool SetTagname(string t) { var old = Tag; Tag = t; foreach (var s in Sinks3.ToList()) s.OnSetTagname(this, old, t, true); return true; }
    public void ReleaseObjectPointer() { }
}

/// <summary>The kernel's plant: Parent and Previous give a node's place; events are raised at once.</summary>
public class TPlant : IPACTwarePlant3
{
    public readonly List<TPlantNode> Nodes = new List<TPlantNode>();
    public readonly List<IPACTwarePlantEvents3> Sinks = new List<IPACTwarePlantEvents3>();
    public readonly List<string> Calls = new List<string>();
    public readonly List<Action> Pending = new List<Action>();
    int m_Next;
    public void Flush() { var p = Pending.ToList(); Pending.Clear(); p.ForEach(a => a()); }
    public TPlantNode Make(string caption, TPlantNode parent, TPlantNode previous, IPACTwareProjectNode proj = null)
    {
        var n = new TPlantNode { Id = "P" + (++m_Next), Cap = caption, Par = parent, Prev = previous, Proj = proj, Plant = this };
        foreach (var o in Nodes.Where(x => x.Par == parent && x.Prev == previous)) o.Prev = n;
        Nodes.Add(n);
        return n;
    }
    public bool AddEventSink(IPACTwarePlantEvents3 sink) { Sinks.Add(sink); return true; }
    public bool RemoveEventSink(IPACTwarePlantEvents3 sink) { return Sinks.Remove(sink); }
    public bool AddPlantNode(IPACTwarePlantNode3 parent, IPACTwarePlantNode3 previous, string caption, Icon icon, IPACTwareProjectNode projnode, ref string refid)
    {
        Calls.Add("Add " + caption + "|" + (parent == null ? "" : parent.Caption) + "|" + (projnode == null ? "" : projnode.id));
        var id = refid;
        // as the kernel: the node is made later on the GUI thread
        Pending.Add(() => { var n = Make(caption ?? "", (TPlantNode)parent, (TPlantNode)previous, projnode); foreach (var s in Sinks.ToList()) s.OnAddPlantNode(id, n, true); });
        return true;
    }
    public object MovePlantNode(IPACTwarePlantNode3 newparent, IPACTwarePlantNode3 newprevious, IPACTwarePlantNode3 node, ref string refid)
    {
        var n = (TPlantNode)node;
        Calls.Add("Move " + n.Cap + "|" + (newparent == null ? "" : newparent.Caption));
        foreach (var o in Nodes.Where(x => x.Prev == n)) o.Prev = n.Prev;
        n.Par = (TPlantNode)newparent; n.Prev = (TPlantNode)newprevious;
        foreach (var o in Nodes.Where(x => x != n && x.Par == n.Par && x.Prev == n.Prev)) o.Prev = n;
        foreach (var s in Sinks.ToList()) s.OnMovePlantNode(refid, n, true);
        return true;
    }
    public bool RemovePlantNode(IPACTwarePlantNode3 node, ref string refid)
    {
        Calls.Add("Remove " + node.Caption);
        Nodes.Remove((TPlantNode)node);
        foreach (var s in Sinks.ToList()) s.OnRemovePlantNode(refid, node, true);
        return true;
    }
    public bool Changed { get { return false; } }
    public IPACTwarePlantNodeCollection3 Collection { get { return new PCol { L = Nodes.Cast<IPACTwarePlantNode3>().ToList() }; } }
    public IPACTwarePlantNode3 GetPlantNode(string id) { return Nodes.FirstOrDefault(n => n.Id == id); }
    public void ReleasePlantNode(string id) { }
    class PCol : IPACTwarePlantNodeCollection3
    {
        public List<IPACTwarePlantNode3> L;
        public int Count { get { return L.Count; } }
        public IPACTwarePlantNode3 Item(object i) { return i is int ? L[(int)i - 1] : L.FirstOrDefault(n => n.id == (string)i); }
    }
}

public class TPlantNode : IPACTwarePlantNode3
{
    public string Id, Cap;
    public TPlantNode Par, Prev;
    public IPACTwareProjectNode Proj;
    public TPlant Plant;
    public readonly List<IPACTwarePlantNodeEvents3> Sinks = new List<IPACTwarePlantNodeEvents3>();
    public bool AddEventSink(IPACTwarePlantNodeEvents3 sink) { Sinks.Add(sink); return true; }
    public bool RemoveEventSink(IPACTwarePlantNodeEvents3 sink) { return Sinks.Remove(sink); }
    public string Caption { get { return Cap; } set { Cap = value; foreach (var s in Sinks.ToList()) s.OnCaption(this, value); } }
    public IPACTwareProjectNode ProjectNode { get { return Proj; } set { Proj = value; foreach (var s in Sinks.ToList()) s.OnProjectNode(this, value); } }
    public DateTime ChangeDate { get { return DateTime.Now; } }
    public bool Changed { get { return false; } }
    public IPACTwarePlantNodeCollection3 Children { get { return null; } }
    public DateTime CreationDate { get { return DateTime.Now; } }
    public string GetPersistentData(IPACTwareDescriptor d) { return ""; }
    public string GetPrintStream(PACTwareEnumUserinterfaceType type, string typinfo) { return ""; }
    public Icon Icon { get; set; }
    public IPACTwarePlantNode3 Parent { get { return Par; } }
    public IPACTwarePlantNode3 Previous { get { return Prev; } }
    public bool SetPersistentData(IPACTwareDescriptor d, string data) { return true; }
    public string id { get { return Id; } }
    public string version { get { return "1"; } }
    public PACTwareEnumObjectTyp typ { get { return PACTwareEnumObjectTyp.ID_PLANTVIEWNODE; } }
}

/// <summary>
/// Stands in for the frame and the kernel: ShowWindow builds the control the source names and hands it a window;
/// the kernel holds the project, the clipboard, the catalogue and the plant.
/// </summary>
public class ViewHost
{
    public readonly Fake Ui, Kernel, Project, Clipboard;
    public readonly Col Nodes = new Col(), ClipNodes = new Col();
    public readonly TPlant Plant = new TPlant();
    public readonly Dictionary<string, object> Windows = new Dictionary<string, object>();
    public readonly List<Control> Shown = new List<Control>();
    public readonly List<string> Log = new List<string>();
    public readonly List<object> ProjectSinks = new List<object>(), ActionSinks = new List<object>();
    public readonly List<IPACTwareProjectEvents3> Sinks3 = new List<IPACTwareProjectEvents3>();
    public readonly HashSet<string> Failing = new HashSet<string>();
    public PACTwareEnumUserRole Role = PACTwareEnumUserRole.ID_USER_ADMINISTRATOR;
    public IPACTwareProjectNode Selected;
    public IPACTwarePlantNode3 SelPlant;
    public IPACTwareCatalogueNode CatEntry;

    public ViewHost()
    {
        Ui = new Fake(typeof(IPACTwareUIKernel), typeof(IPACTwareUIKernel3), typeof(IPACTwareWindowCollection), typeof(IPACTwareUIKernelAction), typeof(IPACTwareAddinKernelEvents));
        Kernel = new Fake(typeof(IPACTwareKernel), typeof(IPACTwareKernel3), typeof(IPACTwareAction), typeof(IPACTwareErrorHandler), typeof(IPACTwareLog));
        Project = new Fake(typeof(IPACTwareProject4), typeof(IPACTwareProject3));
        Clipboard = new Fake(typeof(IPACTwareProject), typeof(IPACTwareProjectInt));
        Ui.Val("PACTwareKernel", Kernel.Obj).Val("get_Language", 1033)
          .On("ShowWindow", a => Show(a[0], (PACTwareEnumUserinterfaceType)a[1], (string)a[2]))
          .On("IPACTwareWindowCollection.Item", a => Windows.ContainsKey((string)a[0]) ? Windows[(string)a[0]] : null)
          .On("ShowMessageBox", a => PACTwareEnumMessageReturn.ID_MSGRC_YES)
          .On("ShowDeviceMenu", a => Note("DeviceMenu " + ((IPACTwareProjectNode)a[0]).id, "1"))
          .On("DoProjectNodeAction", a => Note("Action " + ((IPACTwareProjectNode)a[0]).id + " " + a[1], "1"));
        Kernel.On("get_UserRole", a => Role).Val("Project", Project.Obj).Val("Clipboard", Clipboard.Obj)
          .Val("get_Plant", Plant)
          .On("get_SelectedProjectNode", a => Selected).On("set_SelectedProjectNode", a => { Selected = (IPACTwareProjectNode)a[0]; return null; })
          .On("get_SelectedPlantNode", a => SelPlant).On("set_SelectedPlantNode", a => { SelPlant = (IPACTwarePlantNode3)a[0]; return null; })
          .On("get_SelectedClipboardNode", a => ClipNodes.Count > 0 ? ClipNodes.L[0] : null)
          .On("Catalogue", a => new Fake(typeof(IPACTwareCatalogueNodeCollection)).On("Item", b => (string)b[0] == CatEntry.DeviceTypeid ? CatEntry : null).Obj)
          .On("IPACTwareAction.AddEventSink", a => { ActionSinks.Add(a[0]); return true; });
        Project.Val("get_Collection", Nodes).On("GetProjectNode", a => Nodes.Item((string)a[0]))
          .On("IPACTwareProject.AddEventSink", a => { ProjectSinks.Add(a[0]); return true; })
          .On("AddEventSink3", a => { Sinks3.Add((IPACTwareProjectEvents3)a[0]); return true; })
          .On("RemoveEventSink3", a => Sinks3.Remove((IPACTwareProjectEvents3)a[0]))
          .On("RemoveProjectNode", a => Note("Remove " + a[0]))
          .On("AddProjectNode", a => Note("Add " + a[0] + "|" + a[1] + "|" + a[2]))
          .On("ConnectNode", a => Act((string)a[0], "Connect", PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, (s, id, ok) => s.OnConnectNode(id, ok)))
          .On("DisconnectNode", a => Act((string)a[0], "Disconnect", PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, (s, id, ok) => s.OnDisconnectNode(id, ok)))
          .On("DownloadNode", a => Act((string)a[0], "Download", null, (s, id, ok) => s.OnDownloadNode(id, ok)))
          .On("UploadNode", a => Act((string)a[0], "Upload", null, (s, id, ok) => s.OnUploadNode(id, ok)));
        Clipboard.On("GetProjectNode", a => ClipNodes.Item((string)a[0]))
          .On("IPACTwareProjectInt.AddProjectNode", a => { ClipNodes.L.Add((IPACTwareProjectNode)a[0]); return true; });
    }

    object Note(string s, object ret = null) { Log.Add(s); return ret ?? true; }

    /// <summary>The kernel's answer to Connect/Disconnect/Download/Upload: the node changes and the project sinks hear of it.</summary>
    object Act(string id, string what, PACTwareEnumNodeOnlineState? state, Action<IPACTwareProjectEvents3, string, bool> report)
    {
        Log.Add(what + " " + id);
        var node = (TNode)Nodes.Item(id);
        bool ok = !Failing.Contains(id);
        if (ok && state.HasValue) node.SetOnline(state.Value);
        foreach (var s in Sinks3.ToList()) report(s, id, ok);
        return true;
    }

    public TNode Add(TNode n) { Nodes.L.Add(n); return n; }

    public static IPACTwareProtocolCollection Protocols(params string[] ids)
    {
        var l = ids.Select(i => (IPACTwareProtocol)new Fake(typeof(IPACTwareProtocol)).Val("get_Id", i).Val("get_Name", "Prot " + i).Obj).ToList();
        return (IPACTwareProtocolCollection)new Fake(typeof(IPACTwareProtocolCollection)).Val("get_Count", l.Count).On("Item", a => l[(int)a[0] - 1]).Obj;
    }
    public static IPACTwareCatalogueNode Catalogue(string id, string[] required = null, string[] supported = null)
    {
        return (IPACTwareCatalogueNode)new Fake(typeof(IPACTwareCatalogueNode), typeof(IPACTwareDescriptor)).Val("get_id", id).Val("get_DeviceTypeid", id)
            .Val("get_Name", "Type " + id).Val("get_RequiredProtocols", Protocols(required ?? new string[0]))
            .Val("get_SupportedProtocols", Protocols(supported ?? new string[0])).Val("UseCaseSupported", true).Obj;
    }

    /// <summary>What the frame does for ShowWindow: the control named by the source's ProgId, in a window.</summary>
    public string Show(object src, PACTwareEnumUserinterfaceType typ, string typinfo)
    {
        var progid = ((IPACTwareControlInformation)src).GetUserInterfaceProgId(typ, typinfo);
        if (progid == "") return "";
        var ctrl = (Control)Activator.CreateInstance(src.GetType().Assembly.GetTypes().First(t => t.Name == progid));
        var frm = new Form { Size = new Size(900, 500) };
        ctrl.Dock = DockStyle.Fill;
        frm.Controls.Add(ctrl);
        frm.Show();
        var id = "W" + (Shown.Count + 1);
        var wnd = new Fake(typeof(IPACTwareWindow), typeof(IPACTwareControlEvents)).Val("get_id", id)
            .On("Unload", a => { Windows.Remove(id); ((IPACTwareControl)ctrl).Unload(); frm.Dispose(); return true; });
        Windows[id] = wnd.Obj;
        Shown.Add(ctrl);
        Assert.True(((IPACTwareControl)ctrl).Initialise((IPACTwareControlEvents)wnd.Obj, (IPACTwareDescriptor)src, typ, typinfo));
        Pump();
        return id;
    }

    public static void Pump() { for (int i = 0; i < 5; i++) Application.DoEvents(); }
    public static C1FlexGrid Grid(Control c) { return (C1FlexGrid)c.Controls.Find("gridData", true)[0]; }
    public static object Call(object o, string name, params object[] args)
    {
        return o.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).Invoke(o, args);
    }
    public static int RowOf(C1FlexGrid g, string col, string value)
    {
        for (int r = 1; r < g.Rows.Count; r++) if (value.Equals(g[r, col])) return r;
        return -1;
    }
    /// <summary>A client point inside cell (row, col), found through the grid's own hit test.</summary>
    public static Point Pt(C1FlexGrid g, int row, string col)
    {
        int c = g.Cols[col].Index;
        for (int y = 1; y < g.Height; y += 3)
            if (g.HitTest(2, y).Row == row)
                for (int x = 1; x < g.Width; x += 5)
                    if (g.HitTest(x, y).Column == c) return new Point(x, y);
        throw new Exception("cell not shown");
    }
    /// <summary>Drags text onto a cell: DragOver's effect, then the drop where the source allows that effect.</summary>
    public static DragDropEffects Drop(Control view, string text, int row, string col, DragDropEffects allowed)
    {
        var g = Grid(view);
        var p = g.PointToScreen(Pt(g, row, col));
        var e = new DragEventArgs(new DataObject(DataFormats.Text, text), 0, p.X, p.Y, allowed, DragDropEffects.None);
        Call(view, "gridData_DragOver", g, e);
        if ((e.Effect & allowed) != 0) Call(view, "gridData_DragDrop", g, e);
        return e.Effect & allowed;
    }
    public static void Mouse(Control view, MouseButtons b, int row, string col)
    {
        var g = Grid(view);
        var p = Pt(g, row, col);
        Call(view, "gridData_MouseDown", g, new MouseEventArgs(b, 1, p.X, p.Y, 0));
    }
}

/// <summary>The views' and the manager's tests run alone: their windows must not meet other tests' message loops.</summary>
[CollectionDefinition("Views", DisableParallelization = true)]
public class ViewsCollection { }

[Collection("Views")]
public class ProjectViewTests
{
    static ViewHost Host(out TNode com, out TNode dev)
    {
        var h = new ViewHost();
        com = h.Add(new TNode("N1", "COM1", null, ViewHost.Catalogue("CC", null, new[] { "HART" })));
        dev = h.Add(new TNode("N2", "TT101", com, ViewHost.Catalogue("CD", new[] { "HART" })));
        return h;
    }
    static Control Start(ViewHost h, out PWPROJECT3.clsAddin addin)
    {
        PWUtil3.clsRegistry.SaveSettingExt(@"Software\PACTware\PACTware 3.5", "Settings", "frmProjectview", "1");
        addin = new PWPROJECT3.clsAddin();
        Assert.True(addin.Initialise((IPACTwareUIKernel)h.Ui.Obj));
        addin.OnInitialisedFinished();
        return Assert.Single(h.Shown);
    }

    [Fact]
    public void ProjectWindowShowsTreeSelectsAndOffersDeviceMenu()
    {
        TNode com, dev;
        var h = Host(out com, out dev);
        dev.Online = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE;
        PWPROJECT3.clsAddin addin;
        var view = Start(h, out addin);
        var g = ViewHost.Grid(view);
        Assert.Equal("PWPROJECT3.ctrlProjectView", view.GetType().FullName);
        Assert.True(addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, null).Item(1).Checked);
        int r = ViewHost.RowOf(g, "TAG", "TT101");
        Assert.Equal(2, g.Rows[r].Node.Level - g.Rows[1].Node.Level);
        Assert.Equal("Dev TT101", g[r, "DEVICE"]);
        Assert.Equal(3, g[r, "CONNECTEDSORT"]);
        g.Select(r, 0);
        Assert.Same(dev, h.Selected);
        ViewHost.Mouse(view, MouseButtons.Right, r, "TAG");
        Assert.Contains("DeviceMenu N2", h.Log);
        dev.Cap = "Pressure";
        foreach (var s in dev.Sinks.Values) s.OnCaption(dev, "Pressure");
        Assert.Equal("Pressure", g[r, "DEVICE"]);
    }

    [Fact]
    public void RemoveRenameCopyAndOpenedProjectSinks()
    {
        TNode com, dev;
        var h = Host(out com, out dev);
        PWPROJECT3.clsAddin addin;
        var view = Start(h, out addin);
        var g = ViewHost.Grid(view);
        h.Selected = null;
        ViewHost.Call(view, "gridData_KeyDown", g, new KeyEventArgs(Keys.Control | Keys.C));   // nothing selected: no copy, no crash
        Assert.Equal(0, h.ClipNodes.Count);
        int r = ViewHost.RowOf(g, "TAG", "TT101");
        g.Select(r, 0);
        ViewHost.Call(view, "gridData_KeyDown", g, new KeyEventArgs(Keys.Control | Keys.C));
        Assert.Same(dev, Assert.Single(h.ClipNodes.L));
        Assert.True(g.StartEditing(r, 0));
        g.Editor.Text = "TT102";
        g.FinishEditing(false);
        Assert.Equal("TT102", dev.Tag);
        ViewHost.Call(view, "gridData_KeyDown", g, new KeyEventArgs(Keys.Delete));
        Assert.Contains("Remove N2", h.Log);
        // a project opened from file: its nodes get the view's sinks, so their rows follow them
        var opened = h.Add(new TNode("N3", "FT200", com, ViewHost.Catalogue("CD", new[] { "HART" })));
        foreach (IPACTwareActionEvents s in h.ActionSinks) s.OnOpenProject(true);
        Assert.True(opened.Sinks.Count > 0);
        opened.SetOnline(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE);
        Assert.Equal(2, g[ViewHost.RowOf(g, "TAG", "FT200"), "CONNECTEDSORT"]);
    }

    [Fact]
    public void DropTargetsFollowProtocolsAndDragEffectsMatch()
    {
        TNode com, dev;
        var h = Host(out com, out dev);
        PWPROJECT3.clsAddin addin;
        var view = Start(h, out addin);
        var g = ViewHost.Grid(view);
        h.CatEntry = ViewHost.Catalogue("CAT1", new[] { "HART" });
        // the catalogue drags with Copy: a HART device may go below the HART channel, not below the host
        Assert.Equal(DragDropEffects.None, ViewHost.Drop(view, "CAT1", 1, "TAG", DragDropEffects.Copy));
        Assert.Equal(DragDropEffects.Copy, ViewHost.Drop(view, "CAT1", ViewHost.RowOf(g, "TAG", "COM1"), "TAG", DragDropEffects.Copy));
        Assert.Contains("Add N1||CAT1", h.Log);
        // the clipboard drags with Move
        h.ClipNodes.L.Add(new TNode("K1", "CLIP", null, ViewHost.Catalogue("CK")));
        Assert.Equal(DragDropEffects.Move, ViewHost.Drop(view, "K1", 1, "TAG", DragDropEffects.Move));
        Assert.Contains("Add |K1|", h.Log);
    }

    [Fact]
    public void HeaderMenuHidesColumnsAndSwitchesToTable()
    {
        TNode com, dev;
        var h = Host(out com, out dev);
        PWPROJECT3.clsAddin addin;
        var view = Start(h, out addin);
        var g = ViewHost.Grid(view);
        var item = new MenuItem();
        new ContextMenu().MenuItems.AddRange(new[] { new MenuItem(), new MenuItem(), new MenuItem(), new MenuItem(), new MenuItem(), item });  // index 5 = ADDRESS
        ViewHost.Call(view, "mnHeaderColumn_Click", item, EventArgs.Empty);
        Assert.False(g.Cols["ADDRESS"].Visible);
        ViewHost.Call(view, "mnHeaderTableView_Click", null, EventArgs.Empty);
        Assert.Equal(-1, ViewHost.RowOf(g, "TAG", "HOST PC"));
        Assert.False(g.Rows[1].IsNode);
    }
}

[Collection("Views")]
public class PlantViewTests
{
    static Control Open(ViewHost h, out PWPLANT.clsAddin addin)
    {
        addin = new PWPLANT.clsAddin();
        Assert.True(addin.Initialise((IPACTwareUIKernel)h.Ui.Obj));
        var item = addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, null).Item(1);
        Assert.False(item.Checked);
        Assert.NotEqual("", h.Show(addin, item.UiTyp, item.UiTypInfo));
        return h.Shown.Last();
    }
    static string[] Tags(C1FlexGrid g) { return Enumerable.Range(1, g.Rows.Count - 1).Select(r => (string)g[r, "TAG"]).ToArray(); }

    [Fact]
    public void ViewMenuOpensAndClosesThePlantView()
    {
        var h = new ViewHost();
        PWPLANT.clsAddin addin;
        var view = Open(h, out addin);
        var item = addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, null).Item(1);
        Assert.True(item.Checked);
        Assert.Equal("", h.Show(addin, item.UiTyp, item.UiTypInfo));
        addin.StartApplication(item.UiTyp, item.UiTypInfo);
        Assert.Empty(h.Windows);
        Assert.False(addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, null).Item(1).Checked);
    }

    [Fact]
    public void TreeFollowsParentAndPreviousAsTheKernelLoadsIt()
    {
        var h = new ViewHost();
        var a = h.Plant.Make("A", null, null);
        var a2 = h.Plant.Make("A2", a, null);
        var a1 = h.Plant.Make("A1", a, null);      // now before A2
        var b = h.Plant.Make("B", null, a);
        h.Plant.Nodes.Reverse();                   // the collection's order does not matter
        PWPLANT.clsAddin addin;
        var g = ViewHost.Grid(Open(h, out addin));
        Assert.Equal(new[] { "A", "A1", "A2", "B", "<New root entry>" }, Tags(g));
        Assert.Equal(1, g.Rows[2].Node.Level);
        // a node added after A goes behind A's whole subtree
        string refid = "";
        h.Plant.AddPlantNode(null, a, "C", null, null, ref refid);
        h.Plant.Flush();
        Assert.Equal(new[] { "A", "A1", "A2", "C", "B", "<New root entry>" }, Tags(g));
    }

    [Fact]
    public void AddRenameMoveAndRemovePlantNodes()
    {
        var h = new ViewHost();
        PWPLANT.clsAddin addin;
        var view = Open(h, out addin);
        var g = ViewHost.Grid(view);
        Assert.True(g.StartEditing(1, 0));         // typing over the root entry adds a top node
        g.Editor.Text = "Tank";
        g.FinishEditing(false);
        h.Plant.Flush();
        g.StartEditing(ViewHost.RowOf(g, "TAG", "<New root entry>"), 0);
        g.Editor.Text = "Pump";
        g.FinishEditing(false);
        h.Plant.Flush();
        Assert.Equal(new[] { "Tank", "Pump", "<New root entry>" }, Tags(g));
        g.StartEditing(1, 0);
        g.Editor.Text = "Tank 1";
        g.FinishEditing(false);
        Assert.Equal("Tank 1", h.Plant.Nodes[0].Cap);
        h.Plant.Nodes[0].Caption = "Tank 2";       // renamed elsewhere: the cell follows
        Assert.Equal("Tank 2", g[1, "TAG"]);
        // moving Pump onto Tank 1 makes it its child; a node cannot go below itself
        var pump = h.Plant.Nodes[1];
        Assert.Equal(DragDropEffects.None, ViewHost.Drop(view, pump.Id, 2, "TAG", DragDropEffects.Copy));
        Assert.Equal(DragDropEffects.Copy, ViewHost.Drop(view, pump.Id, 1, "TAG", DragDropEffects.Copy));
        Assert.Same(h.Plant.Nodes[0], pump.Par);
        Assert.Equal(1, g.Rows[2].Node.Level);
        g.Select(2, 0);
        Assert.Same(pump, h.SelPlant);
        ViewHost.Call(view, "gridData_KeyDown", g, new KeyEventArgs(Keys.Delete));
        Assert.Equal(new[] { "Tank 2", "<New root entry>" }, Tags(g));
    }

    [Fact]
    public void ProjectNodeIsLinkedByDragFromTheProjectView()
    {
        var h = new ViewHost();
        var dev = h.Add(new TNode("N2", "TT101"));
        var tank = h.Plant.Make("Tank", null, null);
        PWPLANT.clsAddin addin;
        var view = Open(h, out addin);
        var g = ViewHost.Grid(view);
        // the project view drags with Move or Copy; the plant view takes Copy
        Assert.Equal(DragDropEffects.Copy, ViewHost.Drop(view, "N2", 1, "DEVICE", DragDropEffects.Move | DragDropEffects.Copy));
        Assert.Same(dev, tank.Proj);
        Assert.Equal("TT101", g[1, "DEVICETAG"]);
        Assert.Equal("N2", g[1, "PROJNODEID"]);
        // on the tag column the device becomes a new child node instead
        ViewHost.Drop(view, "N2", 1, "TAG", DragDropEffects.Copy);
        Assert.Contains("Add |Tank|N2", h.Plant.Calls);
    }
}
