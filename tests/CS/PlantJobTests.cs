using System;
using System.IO;
using System.Linq;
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
        m_Grid = UserGrid.Of(View());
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

    private int Row(string tag) { return UserGrid.Row(m_Grid, "TAG", tag); }

    /// <summary>A new top-level node typed over the empty root entry, the last row.</summary>
    private void Add(string tag) { UserGrid.Type(m_Grid, m_Grid.Rows.Count - 1, "TAG", tag); }

    /// <summary>The node dragged onto the row.</summary>
    private void Drop(string tag, int row)
    {
        Assert.Equal(DragDropEffects.Copy, UserGrid.Drop(m_Grid, (string)m_Grid[Row(tag), "NODEID"], row, "TAG", DragDropEffects.Copy));
    }

    /// <summary>The kernel's plant node of that caption.</summary>
    private IPACTwarePlantNode3 Node(string tag)
    {
        IPACTwarePlantNodeCollection3 plant = ((IPACTwareKernel3)m_Run.Kernel).Plant.Collection;
        return Enumerable.Range(1, plant.Count).Select(i => plant.Item(i)).Single(n => n.Caption == tag);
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
        UserGrid.Click(m_Grid, Row("A"), "TAG");
        DateTime created = Node("B").CreationDate;
        string file = Path.Combine(Path.GetTempPath(), "plant" + Guid.NewGuid().ToString("N") + ".PW3");
        try
        {
            Assert.True(Action.SaveProject(file));
            Assert.True(Action.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO));
            ProgramRun.Pump();
            Assert.Equal(new[] { "A", " B", " C" }, Rows());
            // The file keeps a node's creation date to the second.
            Assert.Equal(created.AddTicks(-(created.Ticks % TimeSpan.TicksPerSecond)), Node("B").CreationDate);
            // A selected node does not outlive the open: Delete after adding a node acts on nothing.
            Add("D");
            Assert.Null(((IPACTwareKernel3)m_Run.Kernel).SelectedPlantNode);
            UserGrid.Key(m_Grid, Keys.Delete);
            Assert.Equal(new[] { "A", " B", " C", "D" }, Rows());
            // D, typed below the nested C, follows the last top-level node, A.
            Assert.Equal("A", Node("D").Previous.Caption);
        }
        finally
        {
            File.Delete(file);
        }
    }

    /// <summary>A listener that refuses every removal, as an add-in may.</summary>
    private class Refuser : IPACTwarePlantEvents3, IPACTwareDescriptor
    {
        public string id { get { return "{5B0E3C55-7A1D-4F0B-9A5E-2C1D3E4F5A6B}"; } }
        public string version { get { return "1"; } }
        public PACTwareEnumObjectTyp typ { get { return PACTwareEnumObjectTyp.ID_PWADDIN; } }
        public bool AddPlantNodeValid(string refid, IPACTwarePlantNode3 parent, IPACTwarePlantNode3 previous, string caption, System.Drawing.Icon icon, IPACTwareProjectNode projnode) { return true; }
        public bool RemovePlantNodeValid(string refid, IPACTwarePlantNode3 node) { return false; }
        public void OnAddPlantNode(string refid, IPACTwarePlantNode3 node, bool success) { }
        public void OnMovePlantNode(string refid, IPACTwarePlantNode3 node, bool success) { }
        public void OnChanged(bool changed) { }
        public void OnRemovePlantNode(string refid, IPACTwarePlantNode3 node, bool success) { }
    }

    [Fact]
    public void ANodeWhoseRemovalIsRefusedKeepsItsPlace()
    {
        Add("A");
        Add("B");
        Drop("B", Row("A"));
        IPACTwarePlant3 plant = ((IPACTwareKernel3)m_Run.Kernel).Plant;
        var refuser = new Refuser();
        Assert.True(plant.AddEventSink(refuser));
        try
        {
            UserGrid.Click(m_Grid, Row("B"), "TAG");
            ProgramSettings.Dialogs(() => UserGrid.Key(m_Grid, Keys.Delete), box => box.Controls.OfType<Button>().First(b => b.Text.Replace("&", "") == "Yes").PerformClick());
            Assert.Equal(new[] { "A", " B" }, Rows());
            Assert.Equal("A", Node("B").Parent.Caption);
        }
        finally
        {
            plant.RemoveEventSink(refuser);
        }
    }

    [Fact]
    public void F2AndDeleteActOnANodeJustAdded()
    {
        Add("A");
        UserGrid.Type(m_Grid, Row("A"), "TAG", "A2");
        Assert.Equal("A2", ((IPACTwareKernel3)m_Run.Kernel).Plant.Collection.Item(1).Caption);
        ProgramRun.Answer("Yes");
        UserGrid.Key(m_Grid, Keys.Delete);
        Assert.Equal(0, ((IPACTwareKernel3)m_Run.Kernel).Plant.Collection.Count);
    }
}
