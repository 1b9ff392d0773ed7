using System;
using System.Linq;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWID;
using PWTests;
using Xunit;

/// <summary>
/// The up/download manager (018) in the program as its start joins it, opened from the Device menu
/// of a stand-in bus master (stubs/StandInDTM) with its devices; the planning engineer logs in.
/// </summary>
[Collection("Program")]
public class UpDownloadTests : IDisposable
{
    readonly ProgramRun m_Run = new ProgramRun();
    public void Dispose() { m_Run.Dispose(); }

    /// <summary>Selects the node, clicks Device > Up-/Download-Manager; act works on the dialog, then Close is clicked.</summary>
    void Manager(IPACTwareProjectNode node, Action<Form, C1FlexGrid> act)
    {
        m_Run.Kernel.SelectedProjectNode = node;
        Exception failed = null;
        bool shown = false;
        ProgramSettings.Dialogs(() => m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Up-/Download-Manager"), f =>
        {
            shown = true;
            try { act(f, ProgramRun.Find<C1FlexGrid>(f, "fgTree")); } catch (Exception e) { failed = e; }
            ProgramRun.Click(f, "bClose");
        });
        Assert.True(shown);
        if (failed != null) throw new Exception("in the dialog", failed);
    }

    /// <summary>Clicks the action's button and waits until the run has ended (the buttons are enabled again).</summary>
    static void Run(Form f, string button)
    {
        ProgramRun.Click(f, button);
        ProgramRun.Pump(() => ProgramRun.Find<Button>(f, "bConnect").Enabled);
    }
    static string[] Results(C1FlexGrid g) { return Enumerable.Range(1, g.Rows.Count - 1).Select(r => g[r, 5] + " " + g[r, "ONLINESTATE"]).ToArray(); }

    [Fact]
    public void DeviceMenuOpensTheManagerWhichDownloadsTheCheckedDevices()
    {
        var bus = m_Run.AddNode("standinbusmaster");
        m_Run.AddNode("standindevice", bus);
        m_Run.AddNode("standindevice", bus);
        Manager(bus, (f, g) =>
        {
            g[2, 1] = true;
            Run(f, "bDownload");
            Assert.Equal(new[] { " Connected - Online", "Success No Connection", " No Connection" }, Results(g));
        });
    }

    [Fact]
    public void AFailingDeviceStopsTheRunOrIsPassedOverAndTheCheckedDevicesAreKept()
    {
        var bus = m_Run.AddNode("standinbusmaster");
        var mute = m_Run.AddNode("standindevice", bus);
        m_Run.AddNode("standindevice", bus);
        // no device answers at address 3 of the stand-in bus
        ((dynamic)mute.ObjectPointer).Parameter.Item("ADDRESS").value = 3;
        Manager(bus, (f, g) =>
        {
            // the bus master's protocol checks the devices that use it
            ProgramRun.Find<C1FlexGrid>(f, "fgProtocols")[1, 1] = true;
            ProgramRun.Click(f, "rbErrStop");
            // the kernel tells of the failed connect, in a message box that is closed
            Run(f, "bDownload");
            Assert.Equal(new[] { " Connected - Online", "Error No Connection", " No Connection" }, Results(g));
            ProgramRun.Click(f, "rbErrContinue");
            Run(f, "bDownload");
            Assert.Equal(new[] { " Connected - Online", "Error No Connection", "Success No Connection" }, Results(g));
        });
        Manager(bus, (f, g) => Assert.Equal(new[] { "Unchecked", "Checked", "Checked" }, Enumerable.Range(1, g.Rows.Count - 1).Select(r => g.GetCellCheck(r, 1).ToString())));
    }
}
