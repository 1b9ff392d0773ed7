using System;
using System.Collections;
using System.Linq;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWID;
using PWUpDownload;
using PWUpDownload.BusinessObjects;
using Xunit;
using Node = PWUpDownload.BusinessObjects.Node;

[Collection("Views")]
public class UpDownloadTests
{
    TNode com, d1, d2, d3;

    ViewHost Host()
    {
        var h = new ViewHost();
        h.Kernel.On("IPACTwareErrorHandler.Add", a => { h.Log.Add("Error " + a[1]); return null; });
        com = h.Add(new TNode("N1", "COM", null, ViewHost.Catalogue("CC", null, new[] { "HART", "PB" })));
        d1 = h.Add(new TNode("N2", "B-dev", com, ViewHost.Catalogue("C1", new[] { "HART" })));
        d2 = h.Add(new TNode("N3", "A-dev", com, ViewHost.Catalogue("C2", new[] { "PB" })));
        d3 = h.Add(new TNode("N4", "C-dev", com, ViewHost.Catalogue("C3", new[] { "X", "HART" })));
        return h;
    }
    static AddinBase Start(ViewHost h)
    {
        var addin = new AddinBase();
        Assert.True(addin.Initialise((IPACTwareUIKernel)h.Ui.Obj));
        return addin;
    }
    static void Behaviour(ErrorBehaviourEnum b)
    {
        typeof(AddinBase).Assembly.GetType("PWUpDownload.GlobalVariables").GetField("ErrorBehaviour").SetValue(null, b);
    }

    /// <summary>Runs the manager's dialog from the node's menu entry; act works on the open dialog.</summary>
    static void RunDialog(AddinBase addin, TNode node, Action<Form> act)
    {
        var item = addin.GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, node).Item(1);
        Assert.True(item.Enabled);
        Exception failed = null;
        var t = new Timer { Interval = 50 };
        t.Tick += delegate
        {
            t.Stop();
            var f = Application.OpenForms.Cast<Form>().Last();
            try { act(f); } catch (Exception e) { failed = e; }
            ((Button)f.Controls.Find("bClose", true)[0]).PerformClick();
        };
        t.Start();
        addin.StartApplication(item.UiTyp, item.UiTypInfo);
        if (failed != null) throw new Exception("in the dialog", failed);
    }
    static C1FlexGrid Tree(Form f) { return (C1FlexGrid)f.Controls.Find("fgTree", true)[0]; }
    static int Row(C1FlexGrid g, string name) { return ViewHost.RowOf(g, "NAME", name); }

    [Fact]
    public void ManagerFromTheNodeMenuRunsShowsResultsAndKeepsTheSelection()
    {
        var h = Host();
        var addin = Start(h);
        const string key = @"Software\PACTware\PACTware 3.5\PWADDIN\{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}";
        bool had = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key) != null;
        // registered, as the program's settings register the add-in: the dialog saves below this key
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key).Close();
        RunDialog(addin, com, f =>
        {
            var g = Tree(f);
            Assert.Equal(new[] { "COM", "A-dev", "B-dev", "C-dev" }, Enumerable.Range(1, g.Rows.Count - 1).Select(r => g[r, "NAME"]).ToArray());
            g[Row(g, "B-dev"), 1] = true;
            ((Button)f.Controls.Find("bConnect", true)[0]).PerformClick();
            Assert.Equal(new[] { "Connect N2" }, h.Log.ToArray());
            Assert.Equal("Success", g[Row(g, "B-dev"), 5]);
            Assert.Equal("Connected - Online", g[Row(g, "B-dev"), "ONLINESTATE"]);
            ((RadioButton)f.Controls.Find("rbErrStop", true)[0]).PerformClick();
        });
        Assert.Contains("<Node id=\"N2\"/>", com.Data.Values.Single());
        // the error behaviour is remembered for the next start
        Behaviour(ErrorBehaviourEnum.CONTINUE);
        Start(h);
        Assert.Equal(ErrorBehaviourEnum.ABORT, typeof(AddinBase).Assembly.GetType("PWUpDownload.GlobalVariables").GetField("ErrorBehaviour").GetValue(null));
        if (!had) Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(key, false);
        // opened again: the selection comes back and online changes still reach the rows
        RunDialog(addin, com, f =>
        {
            var g = Tree(f);
            Assert.Equal(CheckEnum.Checked, g.GetCellCheck(Row(g, "B-dev"), 1));
            d1.SetOnline(PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION);
            Assert.Equal("No Connection", g[Row(g, "B-dev"), "ONLINESTATE"]);
        });
    }

    [Fact]
    public void DownloadWorksNodeByNodeAndContinuesOrAbortsOnAFailingNode()
    {
        var h = Host();
        Start(h);
        foreach (var abort in new[] { false, true })
        {
            h.Log.Clear();
            Behaviour(abort ? ErrorBehaviourEnum.ABORT : ErrorBehaviourEnum.CONTINUE);
            var m = new Manager((IPACTwareProject)h.Project.Obj, com);
            foreach (Node n in m.RootNode.Childs) n.Selected = true;
            h.Failing.Add("N3");
            m.NodeFunctions.DownloadNF.Run(m.RootNode);
            var expect = abort ? new[] { "Connect N3", "Error Download Nodefunction failed on DTM: A-dev" }
                : new[] { "Connect N3", "Error Download Nodefunction failed on DTM: A-dev", "Connect N2", "Download N2", "Disconnect N2", "Connect N4", "Download N4", "Disconnect N4" };
            Assert.Equal(expect, h.Log.ToArray());
            Assert.Equal(NodeState.ERROR, m.RootNode.Childs.Cast<Node>().First().NodeState);
            m.Dispose();
        }
    }

    [Fact]
    public void ProtocolSelectsTheNodesThatUseIt()
    {
        var h = Host();
        Start(h);
        var m = new Manager((IPACTwareProject)h.Project.Obj, null);
        var hart = m.CollectedProtocols.Cast<IPACTwareProtocol>().Single(p => p.Id == "HART");
        Assert.Equal(new[] { "HART", "PB" }, m.CollectedProtocols.Cast<IPACTwareProtocol>().Select(p => p.Id).OrderBy(x => x).ToArray());
        m.SelectByProtocol(new ArrayList { hart }, m.RootNode);
        var com2 = (Node)m.RootNode.Childs.Single();
        Assert.Equal(new[] { false, true, true }, com2.Childs.Cast<Node>().Select(n => n.Selected).ToArray());   // A-dev (PB), B-dev, C-dev
        m.Dispose();
    }
}
