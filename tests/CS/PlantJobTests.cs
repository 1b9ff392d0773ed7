using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWID;
using PWTests;
using Xunit;

/// <summary>
/// The plant view (016) in the program as its start joins it (PWTests.ProgramRun), opened from the
/// View menu; its rows are clicked, typed over and dropped on as a user does.
/// </summary>
[Collection("Program")]
public class PlantJobTests : IDisposable
{
    private readonly ProgramRun m_Run = new ProgramRun();
    private readonly C1FlexGrid m_Grid;

    public PlantJobTests()
    {
        // The frame reopens the view when it was open at the last end.
        if (View() == null)
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Plant view");
        m_Grid = ProgramRun.Find<C1FlexGrid>(View(), "gridData");
    }

    public void Dispose()
    {
        // Closed again, so the next start does not reopen it.
        if (View() != null)
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, "Plant view");
        m_Run.Dispose();
    }

    private Form View()
    {
        return Enumerable.Range(1, m_Run.UI.Count).Select(i => (Form)m_Run.UI.Item(i)).FirstOrDefault(f => f.Text == "Plant view");
    }

    private IPACTwareAction Action { get { return (IPACTwareAction)m_Run.Kernel; } }

    private static void Raise(Control c, string name, EventArgs e)
    {
        typeof(Control).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(c, new object[] { e });
        ProgramRun.Pump();
    }

    private int Row(string tag) { return Enumerable.Range(1, m_Grid.Rows.Count - 1).Single(r => (string)m_Grid[r, "TAG"] == tag); }

    /// <summary>A point of the row's tag cell.</summary>
    private Point At(int row) { return Enumerable.Range(0, m_Grid.Height).Select(y => new Point(40, y)).First(p => m_Grid.HitTest(p).Row == row); }

    private void Click(int row)
    {
        var e = new MouseEventArgs(MouseButtons.Left, 1, At(row).X, At(row).Y, 0);
        Raise(m_Grid, "OnMouseDown", e);
        Raise(m_Grid, "OnMouseUp", e);
    }

    private void Key(Keys key) { Raise(m_Grid, "OnKeyDown", new KeyEventArgs(key)); }

    /// <summary>F2 on the selected row, the text typed, Enter.</summary>
    private void Rename(string text)
    {
        Key(Keys.F2);
        m_Grid.Editor.Text = text;
        Raise(m_Grid.Editor, "OnKeyDown", new KeyEventArgs(Keys.Enter));
    }

    /// <summary>A new top-level node typed over the empty root entry, the last row.</summary>
    private void Add(string tag)
    {
        if (m_Grid.RowSel != m_Grid.Rows.Count - 1)
            Click(m_Grid.Rows.Count - 1);
        Rename(tag);
    }

    /// <summary>The node dragged onto the row.</summary>
    private void Drop(string tag, int row)
    {
        Point p = m_Grid.PointToScreen(At(row));
        var e = new DragEventArgs(new DataObject(DataFormats.Text, (string)m_Grid[Row(tag), "NODEID"]), 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.None);
        Raise(m_Grid, "OnDragOver", e);
        Assert.Equal(DragDropEffects.Copy, e.Effect);
        Raise(m_Grid, "OnDragDrop", e);
    }

    /// <summary>The plant rows, each indented by its level.</summary>
    private string[] Rows()
    {
        return Enumerable.Range(1, m_Grid.Rows.Count - 2).Select(r => new string(' ', m_Grid.Rows[r].Node.Level) + m_Grid[r, "TAG"]).ToArray();
    }

    [Fact]
    public void ANodeMovedOntoAnotherKeepsItsPlaceAfterSaveAndOpen()
    {
        Add("A");
        Add("B");
        Add("C");
        Drop("B", Row("A"));
        Drop("C", Row("A"));
        Assert.Equal(new[] { "A", " B", " C" }, Rows());
        Click(Row("A"));
        string file = Path.Combine(Path.GetTempPath(), "plant" + Guid.NewGuid().ToString("N") + ".PW3");
        try
        {
            Assert.True(Action.SaveProject(file));
            Assert.True(Action.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO));
            ProgramRun.Pump();
            Assert.Equal(new[] { "A", " B", " C" }, Rows());
            // A selected node does not outlive the open: Delete after adding a node acts on nothing.
            Add("D");
            Assert.Null(((IPACTwareKernel3)m_Run.Kernel).SelectedPlantNode);
            Key(Keys.Delete);
            Assert.Equal(new[] { "A", " B", " C", "D" }, Rows());
        }
        finally
        {
            File.Delete(file);
        }
    }

    [Fact]
    public void F2AndDeleteActOnANodeJustAdded()
    {
        Add("A");
        Click(Row("A"));
        Rename("A2");
        Assert.Equal("A2", ((IPACTwareKernel3)m_Run.Kernel).Plant.Collection.Item(1).Caption);
        ProgramRun.Answer("Yes");
        Key(Keys.Delete);
        Assert.Equal(0, ((IPACTwareKernel3)m_Run.Kernel).Plant.Collection.Count);
    }
}
