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
    public static string[] Column(C1FlexGrid g, string col) { return Enumerable.Range(1, g.Rows.Count - 1).Select(r => Convert.ToString(g[r, col])).ToArray(); }
    public static int Row(C1FlexGrid g, string col, string value) { return Array.IndexOf(Column(g, col), value) + 1; }
    static void On(Control c, string name, EventArgs e)
    {
        typeof(Control).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
        ProgramRun.Pump();
    }
    /// <summary>A client point inside cell (row, col), found through the grid's hit test.</summary>
    static Point Pt(C1FlexGrid g, int row, string col)
    {
        for (int y = 1; y < g.Height; y += 3)
            for (int x = 1; x < g.Width && g.HitTest(2, y).Row == row; x += 5)
                if (g.HitTest(x, y).Column == g.Cols[col].Index) return new Point(x, y);
        throw new Exception("cell not shown");
    }
    public static void Click(C1FlexGrid g, int row, string col, MouseButtons b = MouseButtons.Left)
    {
        var p = Pt(g, row, col);
        On(g, "OnMouseDown", new MouseEventArgs(b, 1, p.X, p.Y, 0));
        On(g, "OnMouseUp", new MouseEventArgs(b, 1, p.X, p.Y, 0));
    }
    public static void Key(C1FlexGrid g, Keys k) { On(g, "OnKeyDown", new KeyEventArgs(k)); }
    public static void Type(C1FlexGrid g, int row, string col, string text)
    {
        Click(g, row, col);
        Assert.True(g.StartEditing(row, g.Cols[col].Index));
        g.Editor.Text = text;
        g.FinishEditing(false);
        ProgramRun.Pump();
    }
    /// <summary>Drags text onto a cell: DragOver's effect, then the drop where the source allows it.</summary>
    public static DragDropEffects Drop(C1FlexGrid g, string text, int row, string col, DragDropEffects allowed)
    {
        var p = g.PointToScreen(Pt(g, row, col));
        var e = new DragEventArgs(new DataObject(DataFormats.Text, text), 0, p.X, p.Y, allowed, DragDropEffects.None);
        On(g, "OnDragOver", e);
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
    readonly ProgramRun m_Run = new ProgramRun();
    public void Dispose() { m_Run.Dispose(); }
    IPACTwareKernel Kernel { get { return m_Run.Kernel; } }

    /// <summary>The view left open opens with the program; View > Project closes it and opens it again.</summary>
    C1FlexGrid Open()
    {
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Project");
        Assert.DoesNotContain(m_Run.Main.MdiChildren, f => f.Controls.Find("gridData", true).Length > 0);
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Project");
        return UserGrid.Of(m_Run.Main.MdiChildren.Last());
    }

    [Fact]
    public void ViewMenuOpensTheViewWhichShowsTheProjectSelectsAndFollowsTheConnect()
    {
        var g = Open();
        var bus = m_Run.AddNode("standinbusmaster");
        var dev = m_Run.AddNode("standindevice", bus);
        Assert.Equal(new[] { "HOST PC", "BUS1", "TAG1" }, UserGrid.Column(g, "TAG"));
        int r = UserGrid.Row(g, "TAG", "TAG1");
        Assert.Equal(2, g.Rows[r].Node.Level - g.Rows[1].Node.Level);
        UserGrid.Click(g, r, "TAG");
        Assert.Same(dev, Kernel.SelectedProjectNode);
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Connect");
        Assert.Equal(PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE, dev.OnlineState);
        Assert.Equal(3, g[r, "CONNECTEDSORT"]);
    }
}
