// The grid members the monitor, plant, project and up/download views rely on, where a wrong answer
// breaks one of their jobs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using Xunit;

public class C1FlexGridTests
{
    private static C1FlexGrid Grid(string info, int rows)
    {
        var g = new C1FlexGrid { Size = new Size(400, 200) };
        g.ColumnInfo = info;
        g.Rows.Count = rows;
        return g;
    }

    private static void Mouse(Control c, string what, int x, int y)
    {
        typeof(Control).GetMethod(what, BindingFlags.Instance | BindingFlags.NonPublic)
            .Invoke(c, new object[] { new MouseEventArgs(MouseButtons.Left, 1, x, y, 0) });
    }

    private class ByText : IComparer
    {
        public C1FlexGrid G;
        // Reads the rows' data through their indices, as the monitor's comparer does.
        public int Compare(object x, object y) { return string.CompareOrdinal((string)G[((Row)x).SafeIndex, 1], (string)G[((Row)y).SafeIndex, 1]); }
    }

    // Monitor: typed columns by name, selection marks raising SelChange (message properties follow it),
    // a comparer over rows, header clicks with BeforeSort Cancel / AfterSort.
    [Fact]
    public void SelectionComparerSortAndHeaderSortEvents()
    {
        var g = Grid("3,1,0,0,0,85,Columns:0{Width:40;Name:\"Nr\";}\t1{Width:90;Name:\"Text\";DataType:System.String;}\t2{Name:\"Time\";DataType:System.DateTime;}\t", 1);
        g.SelectionMode = SelectionModeEnum.ListBox;
        foreach (var t in new[] { "c", "a", "b" }) { Row r = g.Rows.Add(); g.SetData(r.Index, "Text", t); g.SetData(r.Index, "Time", "2020-01-02 03:04:05"); }
        Assert.IsType<DateTime>(g[1, "Time"]);
        int changes = 0;
        g.SelChange += delegate { changes++; };
        g.Rows[2].Selected = true;
        Assert.Equal(1, changes);
        Assert.Equal(2, g.Rows.Selected.Single().Index);
        g.Sort(new ByText { G = g });
        Assert.Equal(new[] { "a", "b", "c" }, new[] { 1, 2, 3 }.Select(i => (string)g[i, "Text"]));
        Assert.Equal(1, g.Rows.Selected.Single().Index);   // the mark moved with its row
        g.Rows.Remove(1);
        Assert.Equal(3, g.Rows.Count);

        var sorts = new List<string>();
        bool cancel = true;
        g.BeforeSort += (s, e) => { sorts.Add("before" + e.Col + e.Order); e.Cancel = cancel; };
        g.AfterSort += (s, e) => sorts.Add("after" + e.Col + e.Order);
        for (int i = 0; i < 3; i++) { Mouse(g, "OnMouseDown", 60, 5); Mouse(g, "OnMouseUp", 60, 5); cancel = false; }
        Assert.Equal(new[] { "before1Ascending", "before1Ascending", "after1Ascending", "before1Descending", "after1Descending" }, sorts);
        Assert.Equal(new[] { "c", "b" }, new[] { 1, 2 }.Select(i => (string)g[i, "Text"]));
        Assert.Equal(1, g.HitTest(new Point(60, 20)).Row);
    }

    // Up/download and catalogue: Boolean cells are check boxes, other cells keep their own check mark;
    // every data change raises CellChanged; named styles from StyleInfo fall back to Normal.
    [Fact]
    public void ChecksCellChangedAndNamedStyles()
    {
        var g = Grid("3,1,0,0,0,85,Columns:0{Visible:False;}\t1{Width:25;DataType:System.Boolean;}\t2{Width:100;Name:\"NAME\";}\t", 1);
        g.StyleInfo = "Normal{Font:Microsoft Sans Serif, 8.25pt;BackColor:Window;}\tMsgError{ForeColor:Red;}\tONLINEHIGHLIGHT{BackColor:128, 255, 128;}\t";
        var changed = new List<string>();
        g.CellChanged += (s, e) => changed.Add(e.Row + "," + e.Col);
        Row r = g.Rows.Add();
        r[1] = "True";
        g.SetCellCheck(1, 2, CheckEnum.Checked);
        Assert.Equal(CheckEnum.Checked, g.GetCellCheck(1, 1));
        Assert.Equal(CheckEnum.Checked, g.GetCellCheck(1, 2));
        g.SetCellCheck(1, 1, CheckEnum.Unchecked);
        Assert.Equal(false, g[1, 1]);
        Assert.Equal(new[] { "1,1", "1,2", "1,1" }, changed);
        Assert.Equal(Color.Red.ToArgb(), g.Styles["msgerror"].ForeColor.ToArgb());
        Assert.Equal(SystemColors.Window.ToArgb(), g.Styles["MsgError"].BackColor.ToArgb());
        Assert.Equal(Color.FromArgb(128, 255, 128), g.Styles["ONLINEHIGHLIGHT"].BackColor);
        r.StyleNew.ForeColor = Color.Blue;
        Assert.Equal(Color.Red.ToArgb(), g.Styles["MsgError"].ForeColor.ToArgb());
    }

    // Plant and project views: node levels, children, sorting with subtrees, collapse, moving a subtree.
    [Fact]
    public void TreeNodesChildrenCollapseMoveAndSort()
    {
        var g = Grid("2,0,0,0,0,75,Columns:0{Width:100;Name:\"TAG\";}\t1{Name:\"KEY\";}\t", 1);
        g.Tree.Column = 0;
        string[] tags = { "R", "b", "b1", "a", "E" };
        int[] levels = { 0, 1, 2, 1, 0 };
        for (int i = 0; i < tags.Length; i++) { Node n = g.Rows.InsertNode(i + 1, levels[i]); g[i + 1, "TAG"] = tags[i]; }
        Func<string> order = () => string.Join(" ", Enumerable.Range(1, g.Rows.Count - 1).Select(i => g[i, "TAG"] + g.Rows[i].Node.Level.ToString()));
        Assert.Equal(2, g.Rows[1].Node.Children);
        g.Sort(SortFlags.Descending, 0);   // the grid's own sort keeps every subtree under its node
        Assert.Equal("R0 b1 b12 a1 E0", order());
        g.Rows[1].Node.Sort(SortFlags.Ascending, 0, 0);
        Assert.Equal("R0 a1 b1 b12 E0", order());
        g.Rows[1].Node.Expanded = false;
        Assert.Equal(5, g.HitTest(new Point(5, 40)).Row);   // rows 2-4 are hidden under R
        g.Rows[1].Node.Expanded = true;
        // To the top level just above E, as the plant view moves a node: child of a helper row, In, Up.
        Row helper = g.Rows.Insert(5);
        helper.IsNode = true;
        g.Rows[3].Node.Move(NodeMoveEnum.ChildOf, helper.Node);
        Assert.Equal("R0 a1 0 b1 b12 E0", order());
        Node moved = g.Rows[4].Node;
        moved.Move(NodeMoveEnum.In);
        moved.Move(NodeMoveEnum.Up);
        g.Rows.Remove(helper);
        Assert.Equal("R0 a1 b0 b11 E0", order());
    }
}
