using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Jigfdt.Fdt100;
using Microsoft.Win32;
using PWID;
using PWPO;
using Xunit;

/// <summary>
/// 014 TCI device object and add-in in the program as its start joins them: the settings file of
/// program/, the frame, the kernel and every registered part; the administrator logs in without the
/// login window. TPF files from tests/data/TCI; the server they name is the stand-in stubs/StandInTCI.
/// An FDT device DTM below the TCI node is not in the repository: this class answers as that DTM
/// (communication callbacks, parameters) where a job needs one.
/// </summary>
[Collection("Program")]
public class TCITests : IDisposable, IPACTwareUIKernelEvents, IFdtCommunicationEvents, IDtmParameter
{
    const string CADDIN = "{41A8E35D-F73D-4A69-B8E7-BC335E60FD0D}";
    const string CDP = "{036D1499-387B-11D4-86E1-00E0987270B9}";
    static readonly string Root = FindRoot();
    readonly frmMain m_Main = new frmMain();
    readonly clsUIKernel m_UI;
    readonly object m_Password4;
    readonly IPACTwareAddinKernel m_Addin;
    /// <summary>What a modal window does once shown (then it is closed); windows shown are logged.</summary>
    Action<Form> m_OnModal = f => { };
    readonly List<string> m_Log = new List<string>();
    string m_Parameters = "<FDT xmlns=\"x-schema:DTMParameterSchema.xml\"><DtmDevice><BusInformation><MasterSlaveBus busAddress=\"0\"/></BusInformation></DtmDevice></FDT>";

    static string FindRoot()
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        while (!Directory.Exists(Path.Combine(dir, "program")))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
        return dir;
    }

    public TCITests()
    {
        string program = Path.Combine(Root, "program");
        m_UI = new clsUIKernel(m_Main);
        m_Main.UIKernel = m_UI;
        modMain.ApplySettings(Path.Combine(program, modMain.CSETTINGSFILE), program);
        m_Password4 = Users("HDJIKPEPJLGAJQMGKLIJJKJHGPLHIFNJ");
        m_UI.AddEventSink(this);
        Assert.True(m_UI.Start(new PWBO.clsPWBO()));
        modMain.TakeOverStarts(m_UI);
        m_Addin = m_UI.Addins.Single(a => ((IPACTwareDescriptor)a).id == CADDIN);
        // the catalogue file may be older than the TCI device object's registration
        Assert.True(((IPACTwareAction)Kernel).ScanDeviceCatalogue());
        Pump();
    }

    public void Dispose()
    {
        ((IPACTwareAction)Kernel).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO);
        m_UI.ExitProgram();
        Users(m_Password4);
    }

    /// <summary>Sets the administrator's password as the parts read it (Mono caches a key per spelling); gives the old one.</summary>
    static object Users(object password4)
    {
        object old = PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, clsUIKernel.CREGPATH, "Users", "Password4", "");
        PWUtil3.clsRegistry.SetRegValue(Registry.LocalMachine, clsUIKernel.CREGPATH, "Users", "Password4", password4);
        return old;
    }

    IPACTwareKernel Kernel { get { return m_UI.PACTwareKernel(); } }

    static void Pump()
    {
        for (int i = 0; i < 30; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(5); }
    }

    /// <summary>A second start hands its command line over: a copy of the TPF file, which it consumes.</summary>
    string CallWith(string tpf)
    {
        string file = Path.GetTempFileName();
        File.Copy(Path.Combine(Root, "tests", "data", "TCI", tpf), file, true);
        Assert.True(modMain.HandOver("PWPO.exe /TCI=" + file));
        for (int i = 0; i < 400 && File.Exists(file); i++) Pump();
        Pump();
        return file;
    }

    IPACTwareCatalogueNode Catalogue(string name)
    {
        for (int i = 1; i <= Kernel.Catalogue().Count; i++)
            if (Kernel.Catalogue().Item(i).Name == name) return Kernel.Catalogue().Item(i);
        return null;
    }

    IPACTwareProjectNode AddTci()
    {
        int count = Kernel.Project().Collection.Count;
        Assert.True(Kernel.Project().AddProjectNode("", "", ((IPACTwareDescriptor)Catalogue("TCI Communication")).id, Guid.NewGuid().ToString()));
        Pump();
        return Kernel.Project().Collection.Item(count + 1);
    }

    /// <summary>A device node of the FDT device object (not in the repository): this class is its DTM.</summary>
    IPACTwareProjectNode DtmNode(Dictionary<string, string> data)
    {
        return (IPACTwareProjectNode)new Fake(typeof(IPACTwareProjectNode)).Val("get_id", "{DTM-NODE}").Val("get_Caption", "Dtm node")
            .Val("get_ObjectPointer", this).On("GetPersistentData", a => data.ContainsKey(((IPACTwareDescriptor)a[0]).id) ? data[((IPACTwareDescriptor)a[0]).id] : "")
            .On("SetPersistentData", a => { data[((IPACTwareDescriptor)a[0]).id] = (string)a[1]; return true; }).Obj;
    }

    /// <summary>Clicks the add-in's device-menu item for node; a window it opens gets m_OnModal.</summary>
    void Click(IPACTwareProjectNode node, int item)
    {
        m_UI.MenuClick(m_Addin, m_Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, node).Item(item));
    }

    static T Find<T>(Control c, string name) where T : Control { return (T)c.Controls.Find(name, true).Single(); }

    static string Frame(string request)
    {
        return "<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">" + request + "</FDT>";
    }

    static string Attr(string xml, string element, string name)
    {
        var doc = new XmlDocument();
        doc.LoadXml(xml);
        return ((XmlElement)doc.GetElementsByTagName(element)[0]).GetAttribute(name);
    }

    [Fact]
    public void CatalogueOffersTheEntryAndTheNodeTakesThePlcNameOfTheConsumedFile()
    {
        Assert.Equal("TCI", Catalogue("TCI Communication").Group);
        string file = CallWith("Sample.tpf");
        Assert.False(File.Exists(file));
        IPACTwareProjectNode tci = AddTci();
        Assert.Equal("PLC1", ((IPACTwareProjectNode3)tci).Address);
        Assert.Equal("<PLC1, TCI Communication>TCI Communication", tci.Caption);
        Assert.Empty(m_Log);
    }

    [Fact]
    public void SecondCallReadsTheNewFileIntoTheNode()
    {
        CallWith("Sample.tpf");
        IPACTwareProjectNode tci = AddTci();
        CallWith("Second.tpf");
        Assert.Equal("PLC2", ((IPACTwareProjectNode3)tci).Address);
        var data = new Dictionary<string, string> { { CADDIN, "DEV-0011" } };
        Assert.Equal(2, m_Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, DtmNode(data)).Count);
    }

    [Fact]
    public void SelectDeviceLinksTheNodeAndWritesTheBusAddressIntoTheDtm()
    {
        CallWith("Sample.tpf");
        var data = new Dictionary<string, string>();
        Kernel.SelectedProjectNode = DtmNode(data);
        m_OnModal = f =>
        {
            ListView list = Find<ListView>(f, "lstData");
            Assert.Equal(new[] { @"Line 1\Pressure PT-101", @"Line 1\Level LT-102" }, list.Items.Cast<ListViewItem>().Select(i => i.Text));
            list.Items[1].Selected = true;
            Find<Button>(f, "btOK").PerformClick();
        };
        Click(Kernel.SelectedProjectNode, 1);
        Assert.Equal(new[] { "Select TCI device" }, m_Log);
        Assert.Equal("DEV-0002", data[CADDIN]);
        Assert.Equal("7", Attr(m_Parameters, "MasterSlaveBus", "busAddress"));
        Kernel.SelectedProjectNode = null;
    }

    [Fact]
    public void DeviceInfoShowsTheFilesDataOfTheLinkedDevice()
    {
        CallWith("Sample.tpf");
        var data = new Dictionary<string, string> { { CADDIN, "DEV-0001" } };
        string[] shown = null;
        m_OnModal = f => shown = new[] { "txtSubsystem", "txtDevice", "txtBusAddress", "txtInfo" }.Select(n => Find<TextBox>(f, n).Text).ToArray();
        Assert.Equal(@"TCI device info <Line 1\Pressure PT-101>", m_Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, DtmNode(data)).Item(2).Caption);
        Click(DtmNode(data), 2);
        Assert.Equal(new[] { "Line 1", "Pressure PT-101", "5", "Pressure transmitter at the tank inlet" }, shown);
    }

    [Fact]
    public void ConnectedNodeRelaysTheDtmsCommunicationToTheServerAndBack()
    {
        CallWith("Sample.tpf");
        IPACTwareProjectNode tci = AddTci();
        Assert.True(Kernel.Project().ConnectNode(tci.id, false));
        Pump();
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, tci.OnlineState);
        var com = (IFdtCommunication)((PWFDTCONNECTOR.IPWFDTConnector)tci).GetCommunicationParent(null);

        Assert.True(com.ConnectRequest(this, "c1", CDP, Frame("<ConnectRequest busAddress=\"5\"/>")));
        string reference = Attr(m_Responses["c1"], "ConnectResponse", "communicationReference");
        Assert.True(com.TransactionRequest("t1", Frame("<TransactionRequest communicationReference=\"" + reference + "\"><ReadRequest slotNumber=\"1\" index=\"2\" length=\"2\"/></TransactionRequest>")));
        Assert.Equal("08 09", Attr(m_Responses["t1"], "ReadResponse", "data"));
        Assert.True(com.DisconnectRequest("d1", Frame("<DisconnectRequest communicationReference=\"" + reference + "\"/>")));
        Assert.Equal(reference, Attr(m_Responses["d1"], "DisconnectResponse", "communicationReference"));
        Assert.Empty(m_Log);
    }

    [Fact]
    public void SavedProjectOpensWithTheNodesIdAndData()
    {
        IPACTwareProjectNode tci = AddTci();
        string id = tci.id, file = Path.Combine(Path.GetTempPath(), "tci" + Guid.NewGuid().ToString("N") + ".PW3");
        Assert.True(tci.SetPersistentData((IPACTwareDescriptor)m_Addin, "DEV-0001"));
        Assert.True(((IPACTwareAction)Kernel).SaveProject(file));
        Assert.True(((IPACTwareAction)Kernel).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO));
        Assert.True(((IPACTwareAction)Kernel).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO));
        Pump();
        IPACTwareProjectNode opened = Kernel.Project().Collection.Item(1);
        Assert.Equal(id, opened.id);
        Assert.Equal("DEV-0001", opened.GetPersistentData((IPACTwareDescriptor)m_Addin));
        Assert.Same(opened, Kernel.Project().GetProjectNode(id));
        File.Delete(file);
    }

    [Fact]
    public void ConnectRequestGetsTheSystemTagOfTheFilesDeviceAtItsAddressElseGoesUnchanged()
    {
        CallWith("Sample.tpf");
        IPACTwareProjectNode tci = AddTci();
        Assert.True(((IPACTwareProjectNodeInt)tci).Connect());
        var com = (IFdtCommunication)tci;
        Assert.True(com.ConnectRequest(this, "a7", CDP, Frame("<ConnectRequest busAddress=\"7\" fdt:systemTag=\"OWN\"/>")));
        Assert.True(com.ConnectRequest(this, "a3", CDP, Frame("<ConnectRequest busAddress=\"3\" fdt:systemTag=\"OWN\"/>")));
        Assert.Equal("DEV-0002", Attr(m_Responses["a7"], "ConnectResponse", "fdt:systemTag"));
        Assert.Equal("OWN", Attr(m_Responses["a3"], "ConnectResponse", "fdt:systemTag"));
    }

    [Fact]
    public void NodeRelaysNothingWhileNotConnected()
    {
        CallWith("Sample.tpf");
        IPACTwareProjectNode tci = AddTci();
        var com = (IFdtCommunication)tci;
        Assert.False(com.ConnectRequest(this, "n1", CDP, Frame("<ConnectRequest busAddress=\"5\"/>")));
        Assert.True(((IPACTwareProjectNodeInt)tci).Connect());
        Assert.True(((IPACTwareProjectNodeInt)tci).Disconnect());
        Assert.False(com.ConnectRequest(this, "n2", CDP, Frame("<ConnectRequest busAddress=\"5\"/>")));
        Assert.Equal("", com.GetSupportedProtocols());
        Assert.Empty(m_Responses);
    }

    [Fact]
    public void ConnectWithAServerThatCannotBeCreatedIsReported()
    {
        string file = Path.GetTempFileName();
        File.WriteAllLines(file, new[] { "[TPF]", "PLCName=PLC3", "CommServerProgId=StandInTCI.Missing" });
        Assert.True(modMain.HandOver("PWPO.exe /TCI=" + file));
        for (int i = 0; i < 400 && File.Exists(file); i++) Pump();
        IPACTwareProjectNode tci = AddTci();
        var errors = (IPACTwareErrorHandler)Kernel;
        int count = errors.ErrorCount;
        Assert.False(((IPACTwareProjectNodeInt)tci).Connect());
        Assert.StartsWith("Der Kommunikationsserver <StandInTCI.Missing> kann nicht erzeugt werden: ", errors[count + 1].Description);
    }

    [Fact]
    public void TpfFileReadsMissingEntriesAsEmptyAndNeedsItsTpfSection()
    {
        string file = Path.GetTempFileName();
        File.WriteAllLines(file, new[] { "[TPF]", "PLCName=PLC9", "[Device1]", "Reference=R1", "[Device2]", "BusAddress=4", "Selected=1", "[Device4]", "Reference=R4" });
        PWDO_TCI.clsTPFDescription desc = PWDO_TCI.clsTPFDescription.CreateObject(file);
        Assert.Equal("", desc.CommServerProgId);
        Assert.Equal(2, desc.DeviceList.Count);
        PWDO_TCI.clsTPFDevice first = desc.GetDeviceByReference("R1");
        Assert.Equal(new[] { "", "", "", "" }, new[] { first.SubsystemName, first.DeviceName, first.BusAddress, first.AdditionalInfo });
        Assert.False(first.DeviceSelected);
        Assert.True(((PWDO_TCI.clsTPFDevice)desc.DeviceList[1]).DeviceSelected);
        File.WriteAllLines(file, new[] { "[Device1]", "Reference=R1" });
        Assert.Null(PWDO_TCI.clsTPFDescription.CreateObject(file));
        File.Delete(file);
    }

    // The DTM's side: communication answers and parameters.
    readonly Dictionary<string, string> m_Responses = new Dictionary<string, string>();
    public void OnAbort(string communicationReference) { m_Responses["abort"] = communicationReference; }
    public void OnConnectResponse(string invokeId, string response) { m_Responses[invokeId] = response; }
    public void OnDisconnectResponse(string invokeId, string response) { m_Responses[invokeId] = response; }
    public void OnTransactionResponse(string invokeId, string response) { m_Responses[invokeId] = response; }
    public string GetParameters(string parameterPath) { return m_Parameters; }
    public bool SetParameters(string parameterPath, string xmlDocument) { m_Parameters = xmlDocument; return true; }

    // The frame's events: a modal window gets m_OnModal once shown, then it is closed.
    public void OnShowModalWindow(string seqid, IPACTwareWindow wnd)
    {
        var f = (Form)wnd;
        Action<Form> act = m_OnModal;
        m_OnModal = x => { };
        f.Shown += (s, e) => { m_Log.Add(wnd.Caption); try { act(f); } finally { f.Close(); } };
    }
    public void OnShowWindow(string seqid, IPACTwareWindow wnd) { }
    public void OnShowProgressWindow(string seqid, IPACTwareWindow wnd) { }
    public void OnInitialisedFinished() { }
    public void OnShowDeviceMenu(string seqid, IPACTwareMenuItem item) { }
}

/// <summary>The whole program in the test process: after the other classes, one test at a time.</summary>
[CollectionDefinition("Program", DisableParallelization = true)]
public class ProgramCollection { }

/// <summary>Test double: a call is answered by the handler "Interface.Member" or "Member" (get_X / set_X), else a default.</summary>
public class Fake : System.Runtime.Remoting.Proxies.RealProxy, System.Runtime.Remoting.IRemotingTypeInfo
{
    readonly Type[] m_Types;
    readonly Dictionary<string, Func<object[], object>> m_H = new Dictionary<string, Func<object[], object>>();
    public readonly List<string> Calls = new List<string>();
    public Fake(params Type[] types) : base(types[0]) { m_Types = types; }
    public Fake On(string name, Func<object[], object> h) { m_H[name] = h; return this; }
    public Fake Val(string name, object v) { return On(name, a => v); }
    public object Obj { get { return GetTransparentProxy(); } }
    public override System.Runtime.Remoting.Messaging.IMessage Invoke(System.Runtime.Remoting.Messaging.IMessage msg)
    {
        var m = (System.Runtime.Remoting.Messaging.IMethodCallMessage)msg;
        Func<object[], object> h;
        object ret = null;
        Calls.Add(m.MethodName);
        var args = m.Args;
        if (m_H.TryGetValue(m.MethodBase.DeclaringType.Name + "." + m.MethodName, out h) || m_H.TryGetValue(m.MethodName, out h)) ret = h(args);
        var rt = ((System.Reflection.MethodInfo)m.MethodBase).ReturnType;
        if (ret == null && rt.IsValueType && rt != typeof(void)) ret = Activator.CreateInstance(rt);
        return new System.Runtime.Remoting.Messaging.ReturnMessage(ret, args, args.Length, m.LogicalCallContext, m);
    }
    public string TypeName { get; set; }
    public bool CanCastTo(Type t, object o) { return m_Types.Any(x => t.IsAssignableFrom(x)); }
}
