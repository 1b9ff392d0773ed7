using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using PWID;
using PWPO;
using PWTests;
using Xunit;

/// <summary>
/// 014 TCI device object and add-in in the program as its start joins them (ProgramRun): the planning
/// engineer logs in through the login window. TPF files from tests/data/TCI; the server they name and
/// the PROFIBUS DP-V1 device below the TCI node (standintcidevice) are the stand-ins of stubs/StandInTCI.
/// </summary>
[Collection("Program")]
public class TCITests : IDisposable
{
    /// <summary>
    /// The add-in's id, used to reach its kernel and as the descriptor under which node data are
    /// stored and read.
    /// </summary>
    const string CADDIN = "{41A8E35D-F73D-4A69-B8E7-BC335E60FD0D}";
    readonly ProgramRun m_Run = new ProgramRun();
    readonly IPACTwareAddinKernel m_Addin;

    public TCITests()
    {
        m_Addin = m_Run.Addin(CADDIN);
        // Joined to this run's UI before any test hands a command line over through
        // modMain.HandOver.
        modMain.TakeOverStarts(m_Run.UI);
    }

    public void Dispose()
    {
        m_Run.Dispose();
    }

    IPACTwareKernel Kernel { get { return m_Run.Kernel; } }

    /// <summary>A later start hands its command line over: a copy of the TPF file, which the add-in consumes.</summary>
    string CallWith(string tpf)
    {
        string file = Path.GetTempFileName();
        // A temporary copy is handed over because the add-in consumes the file it is given;
        // pumping until the file is gone shows that the call was processed.
        File.Copy(Path.Combine(m_Run.Folder, "..", "tests", "data", "TCI", tpf), file, true);
        Assert.True(modMain.HandOver("PWPO.exe /TCI=" + file));
        ProgramRun.Pump(() => !File.Exists(file));
        return file;
    }

    /// <summary>Clicks the Device menu's item for the selected node and waits until done; gives the text of the message box it shows, if any.</summary>
    string Device(string item, Func<bool> done = null)
    {
        string text = null;
        ProgramSettings.Dialogs(() =>
        {
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, item);
            // With a done condition, pumping also stops once a message box has given its text, so
            // a failing action ends the wait as well.
            ProgramRun.Pump(done == null ? null : (Func<bool>)(() => done() || text != null));
        }, box => text = ProgramRun.MessageText(box));
        return text;
    }

    /// <summary>TCI select device: picks the file's device of that row.</summary>
    void Select(int row)
    {
        // Queued before the menu click, because the select window is modal; when it opens, the
        // action selects the row and presses OK.
        m_Run.Modal.Enqueue(f =>
        {
            ProgramRun.Find<ListView>(f, "lstData").Items[row].Selected = true;
            ProgramRun.Click(f, "btOK");
        });
        Device("TCI select device");
    }

    /// <summary>The values the device's parameter window shows, by name.</summary>
    string[] Shown(params string[] names)
    {
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Offline Parameter");
        // The window just opened is the last UI entry.
        var wnd = (Form)m_Run.UI.Item(m_Run.UI.Count);
        string[] values = names.Select(n => ProgramRun.Find<TextBox>(wnd, n).Text).ToArray();
        wnd.Close();
        ProgramRun.Pump();
        return values;
    }

    [Fact]
    public void DeviceBelowTheTciNodeConnectsAndUploadsFromTheServersDeviceAtTheSelectedAddress()
    {
        CallWith("Sample.tpf");
        IPACTwareProjectNode tci = m_Run.AddNode("TCI Communication");
        Assert.Equal("<PLC1, TCI Communication>TCI Communication", tci.Caption);
        IPACTwareProjectNode device = m_Run.AddNode("standintcidevice", tci);
        Kernel.SelectedProjectNode = device;

        // Row 0 of Sample.tpf gives the device node DEV-0001 as its data for the add-in.
        Select(0);
        Assert.Equal("DEV-0001", device.GetPersistentData((IPACTwareDescriptor)m_Addin));
        // Connecting the device also brings its parent TCI node online.
        Assert.Null(Device("Connect", () => device.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE));
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, tci.OnlineState);
        Assert.Null(Device("Upload"));
        // No value was written before, so the server makes each byte from (address + slot + index
        // + i) mod 256: address 5, slot 1, index 1 gives 7 and 8, and index 2 gives 8 and 9.
        Assert.Equal(new[] { "5", "DEV-0001", "07 08", "08 09" }, Shown("ADDRESS", "SYSTEMTAG", "VALUE1", "VALUE2"));

        Device("Disconnect", () => device.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION);
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Offline Parameter");
        var wnd = (Form)m_Run.UI.Item(m_Run.UI.Count);
        ProgramRun.Find<TextBox>(wnd, "ADDRESS").Text = "4";
        wnd.Close();
        Assert.Contains("no answer from the device at bus address 4", Device("Connect", () => false));
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, device.OnlineState);
    }

    [Fact]
    public void SecondCallReadsTheNewFileIntoTheNodeAndTheDeviceMenu()
    {
        CallWith("Sample.tpf");
        IPACTwareProjectNode tci = m_Run.AddNode("TCI Communication");
        IPACTwareProjectNode device = m_Run.AddNode("standintcidevice", tci);
        Assert.True(device.SetPersistentData((IPACTwareDescriptor)m_Addin, "DEV-0011"));
        // With data set to DEV-0011, the add-in's Device menu for this node has one item.
        Assert.Equal(1, m_Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, device).Count);
        CallWith("Second.tpf");
        // After Second.tpf is handed over, the node's address and the menu's second item come from
        // the new file.
        Assert.Equal("PLC2", ((IPACTwareProjectNode3)tci).Address);
        Assert.Equal(@"TCI device info <Line 2\Flow FT-201>", m_Addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, device).Item(2).Caption);
    }

    [Fact]
    public void SavedProjectOpensWithTheNodesIdAndData()
    {
        IPACTwareProjectNode tci = m_Run.AddNode("TCI Communication");
        string id = tci.id, file = Path.Combine(Path.GetTempPath(), "tci" + Guid.NewGuid().ToString("N") + ".PW3");
        Assert.True(tci.SetPersistentData((IPACTwareDescriptor)m_Addin, "DEV-0001"));
        Assert.True(((IPACTwareAction)Kernel).SaveProject(file));
        Assert.True(((IPACTwareAction)Kernel).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO));
        // Opened after the project was replaced by an empty one, the node keeps its id and its
        // add-in data, and GetProjectNode finds the same object under that id.
        Assert.True(((IPACTwareAction)Kernel).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO));
        ProgramRun.Pump();
        IPACTwareProjectNode opened = Kernel.Project().Collection.Item(1);
        Assert.Equal(id, opened.id);
        Assert.Equal("DEV-0001", opened.GetPersistentData((IPACTwareDescriptor)m_Addin));
        Assert.Same(opened, Kernel.Project().GetProjectNode(id));
        File.Delete(file);
    }

    [Fact]
    public void ConnectWithAServerThatCannotBeCreatedIsReported()
    {
        string file = Path.GetTempFileName();
        // The TPF names a ProgId for which no server can be created.
        File.WriteAllLines(file, new[] { "[TPF]", "PLCName=PLC3", "CommServerProgId=StandInTCI.Missing" });
        Assert.True(modMain.HandOver("PWPO.exe /TCI=" + file));
        ProgramRun.Pump(() => !File.Exists(file));
        IPACTwareProjectNode tci = m_Run.AddNode("TCI Communication");
        string shown = null;
        // The error window is modal, so its text is captured by a queued action and the pump waits
        // until it is set.
        m_Run.Modal.Enqueue(f => shown = ProgramRun.Find<RichTextBox>(f, "txtMsg").Text);
        Assert.False(((IPACTwareProjectNodeInt)tci).Connect());
        ProgramRun.Pump(() => shown != null);
        Assert.StartsWith("Der Kommunikationsserver <StandInTCI.Missing> kann nicht erzeugt werden: ", shown);
    }

    [Fact]
    public void TpfFileReadsMissingEntriesAsEmptyAndNeedsItsTpfSection()
    {
        string file = Path.GetTempFileName();
        // Device3 is absent and the list holds two devices, so Device4 is not read.
        File.WriteAllLines(file, new[] { "[TPF]", "PLCName=PLC9", "[Device1]", "Reference=R1", "[Device2]", "BusAddress=4", "Selected=1", "[Device4]", "Reference=R4" });
        PWDO_TCI.clsTPFDescription desc = PWDO_TCI.clsTPFDescription.CreateObject(file);
        Assert.Equal("", desc.CommServerProgId);
        Assert.Equal(2, desc.DeviceList.Count);
        PWDO_TCI.clsTPFDevice first = desc.GetDeviceByReference("R1");
        // Missing keys read as empty strings; a missing Selected reads false, and Selected=1 reads
        // true.
        Assert.Equal(new[] { "", "", "", "" }, new[] { first.SubsystemName, first.DeviceName, first.BusAddress, first.AdditionalInfo });
        Assert.False(first.DeviceSelected);
        Assert.True(((PWDO_TCI.clsTPFDevice)desc.DeviceList[1]).DeviceSelected);
        File.WriteAllLines(file, new[] { "[Device1]", "Reference=R1" });
        // Without a [TPF] section, CreateObject gives null.
        Assert.Null(PWDO_TCI.clsTPFDescription.CreateObject(file));
        File.Delete(file);
    }
}

/// <summary>The whole program in the test process: after the other classes, one test at a time.</summary>
[CollectionDefinition("Program", DisableParallelization = true)]
public class ProgramCollection { }
