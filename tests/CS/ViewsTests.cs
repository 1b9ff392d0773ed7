using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWID;
using PWTests;
using Xunit;

/// <summary>What a user does with a view's grid: the mouse, keys, typing and dropping, through the grid's own handlers.</summary>
static class UserGrid
{
    public static C1FlexGrid Of(Control wnd) { return ProgramRun.Find<C1FlexGrid>(wnd, "gridData"); }
    /// <summary>
    /// Reads rows 1 to Count-1, so a grid with 4 rows gives three values; Convert.ToString turns a
    /// null cell into an empty string, which the CONNECTEDSORT checks rely on.
    /// </summary>
    public static string[] Column(C1FlexGrid g, string col) { return Enumerable.Range(1, g.Rows.Count - 1).Select(r => Convert.ToString(g[r, col])).ToArray(); }
    /// <summary>
    /// Turns the 0-based array index into a grid row: "TAG1" at index 2 gives row 3; a missing
    /// value gives -1 + 1 = 0.
    /// </summary>
    public static int Row(C1FlexGrid g, string col, string value) { return Array.IndexOf(Column(g, col), value) + 1; }
    static void On(Control c, string name, EventArgs e)
    {
        // The On... methods are protected on Control, so they are called by reflection; the grid's
        // own overrides then run as for real input.
        typeof(Control).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
        ProgramRun.Pump();
    }
    /// <summary>A client point inside cell (row, col), found through the grid's hit test.</summary>
    static Point Pt(C1FlexGrid g, int row, string col)
    {
        // Steps down every third pixel line; the inner loop only runs while the point at x = 2 on
        // that line lies in the wanted row, then steps right by 5 until the hit column matches the
        // named column's index.
        for (int y = 1; y < g.Height; y += 3)
            for (int x = 1; x < g.Width && g.HitTest(2, y).Row == row; x += 5)
                if (g.HitTest(x, y).Column == g.Cols[col].Index) return new Point(x, y);
        throw new Exception("cell not shown");
    }
    public static void Click(C1FlexGrid g, int row, string col, MouseButtons b = MouseButtons.Left)
    {
        var p = Pt(g, row, col);
        // A press and release at the same point with one click, so the grid sees a complete click.
        On(g, "OnMouseDown", new MouseEventArgs(b, 1, p.X, p.Y, 0));
        On(g, "OnMouseUp", new MouseEventArgs(b, 1, p.X, p.Y, 0));
    }
    public static void Key(C1FlexGrid g, Keys k) { On(g, "OnKeyDown", new KeyEventArgs(k)); }
    public static void Type(C1FlexGrid g, int row, string col, string text)
    {
        Click(g, row, col);
        // F2 opens the cell editor; its text is then set directly and editing finished, and the
        // pump lets the view handle the new value before the caller checks it.
        Key(g, Keys.F2);
        g.Editor.Text = text;
        g.FinishEditing(false);
        ProgramRun.Pump();
    }
    /// <summary>Drags text onto a cell: DragOver's effect, then the drop where the source allows it.</summary>
    public static DragDropEffects Drop(C1FlexGrid g, string text, int row, string col, DragDropEffects allowed)
    {
        // DragEventArgs carries screen coordinates, so the client point is converted.
        var p = g.PointToScreen(Pt(g, row, col));
        // The effect starts as None; only the grid's DragOver handler can set it.
        var e = new DragEventArgs(new DataObject(DataFormats.Text, text), 0, p.X, p.Y, allowed, DragDropEffects.None);
        On(g, "OnDragOver", e);
        // As in a real drag, the drop only happens when DragOver chose an effect the source
        // allows; a None result means the cell refused.
        if ((e.Effect & allowed) != 0) On(g, "OnDragDrop", e);
        return e.Effect & allowed;
    }
}

/// <summary>
/// The project view (017) in the program as its start joins it, with the stand-in bus master and
/// devices of stubs/StandInDTM; the planning engineer logs in.
/// </summary>
[Collection("Program")]
public class ProjectViewTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test starts its own ProgramRun.
    /// </summary>
    readonly ProgramRun m_Run = new ProgramRun();
    public void Dispose() { m_Run.Dispose(); }
    IPACTwareKernel Kernel { get { return m_Run.Kernel; } }

    /// <summary>Opens the view from View > Project (closing it first if left open from the last start).</summary>
    C1FlexGrid Open()
    {
        var view = m_Run.Main.get_TopMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW);
        // Builds the View menu so the Checked mark of the Project item shows whether the view is
        // open.
        m_Run.Main.BuildMenu(view);
        // If it is open, this first click closes it, so the next click opens a fresh view.
        if (view.DropDownItems.OfType<ToolStripMenuItem>().Single(i => i.Text == "&Project").Checked) m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Project");
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Project");
        // The newly opened view is taken as the last item of the run's UI collection.
        return UserGrid.Of((Control)m_Run.UI.Item(m_Run.UI.Count));
    }

    [Fact]
    public void ViewMenuOpensTheViewWhichShowsTheProjectSelectsAndFollowsTheConnect()
    {
        var g = Open();
        var bus = m_Run.AddNode("standinbusmaster");
        var dev = m_Run.AddNode("standindevice", bus);
        Assert.Equal(new[] { "HOST PC", "BUS1", "TAG1" }, UserGrid.Column(g, "TAG"));
        // A level difference of 2 between the HOST PC row and the TAG1 row shows the device sits
        // under the bus master.
        Assert.Equal(2, g.Rows[3].Node.Level - g.Rows[1].Node.Level);
        UserGrid.Click(g, 2, "TAG");
        Assert.Same(bus, Kernel.SelectedProjectNode);
        UserGrid.Click(g, 3, "TAG");
        Assert.Same(dev, Kernel.SelectedProjectNode);
        // connecting the device connects its bus master first
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Connect");
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, dev.OnlineState);
        Assert.Equal(new[] { "", "3", "3" }, UserGrid.Column(g, "CONNECTEDSORT"));
    }

    [Fact]
    public void KeysCopyPasteAndDeleteTheSelectedNode()
    {
        var g = Open();
        m_Run.AddNode("standindevice", m_Run.AddNode("standinbusmaster"));
        // r stays valid after the paste: the copy is listed after the original, so row r still
        // holds the first TAG1.
        int r = UserGrid.Row(g, "TAG", "TAG1");
        UserGrid.Click(g, r, "TAG");
        UserGrid.Key(g, Keys.Control | Keys.C);
        UserGrid.Click(g, 2, "TAG");
        Assert.Equal("BUS1", Kernel.SelectedProjectNode.Tagname);
        UserGrid.Key(g, Keys.Control | Keys.V);
        Assert.Equal(new[] { "HOST PC", "BUS1", "TAG1", "TAG1" }, UserGrid.Column(g, "TAG"));
        // a connected node is not deleted; deleting asks first
        UserGrid.Click(g, r, "TAG");
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Connect");
        ProgramRun.Answer("Yes");
        ProgramRun.Answer("OK");
        UserGrid.Key(g, Keys.Delete);
        // With the node connected, Delete leaves the project's collection count unchanged at 3.
        Assert.Equal(3, Kernel.Project().Collection.Count);
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Disconnect");
        ProgramRun.Answer("Yes");
        UserGrid.Key(g, Keys.Delete);
        Assert.Equal(new[] { "HOST PC", "BUS1", "TAG1" }, UserGrid.Column(g, "TAG"));
    }

    [Fact]
    public void AnOpenedProjectIsShownAndItsNodesFollowed()
    {
        var g = Open();
        m_Run.AddNode("standindevice", m_Run.AddNode("standinbusmaster"));
        // A unique temp file name keeps runs apart; the file is deleted once reopened.
        var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "view" + Guid.NewGuid().ToString("N") + ".PW3");
        Assert.True(((IPACTwareAction)Kernel).SaveProject(file));
        // The current project is discarded without saving, and the view then shows only the HOST
        // PC row.
        Assert.True(((IPACTwareAction)Kernel).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO));
        ProgramRun.Pump();
        Assert.Equal(new[] { "HOST PC" }, UserGrid.Column(g, "TAG"));
        Assert.True(((IPACTwareAction)Kernel).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO));
        ProgramRun.Pump();
        System.IO.File.Delete(file);
        Assert.Equal(new[] { "HOST PC", "BUS1", "TAG1" }, UserGrid.Column(g, "TAG"));
        Assert.True(Kernel.Project().ConnectNode(Kernel.Project().Collection.Item(1).id, false));
        Assert.Equal(new[] { "", "3", "1" }, UserGrid.Column(g, "CONNECTEDSORT"));
    }

    [Fact]
    public void ACatalogueEntryDropsOnlyBelowANodeOfItsProtocol()
    {
        var g = Open();
        m_Run.AddNode("standinbusmaster");
        var cat = Kernel.Catalogue();
        // Single throws unless exactly one catalogue entry is named standindevice; its id is the
        // text that gets dropped.
        var device = ((IPACTwareDescriptor)Enumerable.Range(1, cat.Count).Select(i => cat.Item(i)).Single(c => c.Name == "standindevice")).id;
        // Row 1 (HOST PC) refuses the entry while row 2 (BUS1) accepts a Copy, which adds TAG1
        // below it.
        Assert.Equal(DragDropEffects.None, UserGrid.Drop(g, device, 1, "TAG", DragDropEffects.Copy));
        Assert.Equal(DragDropEffects.Copy, UserGrid.Drop(g, device, 2, "TAG", DragDropEffects.Copy));
        Assert.Equal(new[] { "HOST PC", "BUS1", "TAG1" }, UserGrid.Column(g, "TAG"));
    }
}

/// <summary>The plant view (016) in the program as its start joins it; the planning engineer logs in.</summary>
[Collection("Program")]
public class PlantViewTests : IDisposable
{
    readonly ProgramRun m_Run = new ProgramRun();
    public void Dispose() { m_Run.Dispose(); }

    [Fact]
    public void ViewMenuOpensThePlantViewWhereTypedEntriesAndDroppedDevicesGoToThePlant()
    {
        var bus = m_Run.AddNode("standinbusmaster");
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Plant view");
        // The plant view is taken as the last item of the run's UI collection.
        var wnd = (Form)m_Run.UI.Item(m_Run.UI.Count);
        var g = UserGrid.Of(wnd);
        UserGrid.Type(g, 1, "TAG", "Tank");
        var plant = ((IPACTwareKernel3)m_Run.Kernel).Plant;
        Assert.Equal("Tank", plant.Collection.Item(1).Caption);
        // the project view drags a node with Move or Copy
        Assert.Equal(DragDropEffects.Copy, UserGrid.Drop(g, ((IPACTwareDescriptor)bus).id, 1, "DEVICETAG", DragDropEffects.Move | DragDropEffects.Copy));
        Assert.Same(bus, plant.Collection.Item(1).ProjectNode);
        Assert.Equal("BUS1", g[1, "DEVICETAG"]);
        // A second click on the same menu item closes the view and disposes its window.
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Plant view");
        Assert.True(wnd.IsDisposed);
    }
}
