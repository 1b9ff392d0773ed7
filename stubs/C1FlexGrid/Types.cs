// Stands in for the enums, event argument classes and delegates of the ComponentOne FlexGrid
// (namespace C1.Win.C1FlexGrid). Only the members that 010, 015, 016, 017 and 018 use.
using System;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public enum SelectionModeEnum { Default = 0, Row = 3, ListBox = 7 }
    [Flags] public enum SortFlags { None = 0, Ascending = 1, Descending = 2 }
    public enum CheckEnum { None = 0, Checked = 1, Unchecked = 2 }
    public enum AllowDraggingEnum { None = 0, Columns = 1, Rows = 2, Both = 3 }
    public enum AllowSortingEnum { None = 0, SingleColumn = 1, MultiColumn = 2 }
    public enum DropModeEnum { None = 0, Manual = 1 }
    public enum FocusRectEnum { None = 0, Light = 1 }
    public enum HighLightEnum { Never = 0, Always = 1, WithFocus = 2 }
    public enum TextAlignEnum { LeftCenter, CenterCenter, RightCenter }
    [Flags] public enum TreeStyleFlags { None = 0, Lines = 1, Symbols = 2, ButtonBar = 4, Leaf = 8, Simple = Lines | Symbols, Complete = Simple | ButtonBar, SimpleLeaf = Simple | Leaf, CompleteLeaf = Complete | Leaf }
    public enum GlyphEnum { Ascending, Descending }
    /// <summary>ChildOf: last child of the given node. In: one level out, placed after its parent's
    /// subtree. Up: swapped with the previous sibling.</summary>
    public enum NodeMoveEnum { ChildOf, In, Up }

    public class RowColEventArgs : EventArgs
    {
        public RowColEventArgs(int row, int col) { Row = row; Col = col; }
        public int Row { get; private set; }
        public int Col { get; private set; }
        public bool Cancel { get; set; }
    }

    public class SortColEventArgs : EventArgs
    {
        public SortColEventArgs(int col, SortFlags order) { Col = col; Order = order; }
        public int Col { get; private set; }
        public SortFlags Order { get; set; }
        /// <summary>Stops the grid's own sort.</summary>
        public bool Cancel { get; set; }
        /// <summary>The handler sorted; the grid does not sort again.</summary>
        public bool Handled { get; set; }
    }

    public class RangeEventArgs : EventArgs
    {
        public RangeEventArgs(CellRange oldRange, CellRange newRange) { OldRange = oldRange; NewRange = newRange; }
        public CellRange OldRange { get; private set; }
        public CellRange NewRange { get; private set; }
        public bool Cancel { get; set; }
    }

    public class ValidateEditEventArgs : EventArgs
    {
        public ValidateEditEventArgs(int row, int col) { Row = row; Col = col; }
        public int Row { get; private set; }
        public int Col { get; private set; }
        /// <summary>Discards the edited text.</summary>
        public bool Cancel { get; set; }
    }

    public class BeforeMouseDownEventArgs : EventArgs
    {
        public BeforeMouseDownEventArgs(MouseButtons button, int clicks, int x, int y) { Button = button; Clicks = clicks; X = x; Y = y; }
        public MouseButtons Button { get; private set; }
        public int Clicks { get; private set; }
        public int X { get; private set; }
        public int Y { get; private set; }
        public bool Cancel { get; set; }
    }

    public delegate void RowColEventHandler(object sender, RowColEventArgs e);
    public delegate void SortColEventHandler(object sender, SortColEventArgs e);
    public delegate void RangeEventHandler(object sender, RangeEventArgs e);
    public delegate void ValidateEditEventHandler(object sender, ValidateEditEventArgs e);
    public delegate void BeforeMouseDownEventHandler(object sender, BeforeMouseDownEventArgs e);

    /// <summary>Result of HitTest: the row and column under a client point, -1 where there is none.</summary>
    public class HitTestInfo
    {
        internal HitTestInfo(int row, int col, int x, int y) { Row = row; Column = col; X = x; Y = y; }
        public int Row { get; private set; }
        public int Column { get; private set; }
        public int X { get; private set; }
        public int Y { get; private set; }
    }

    /// <summary>A block of cells; its Style applies to every cell in it.</summary>
    public class CellRange
    {
        /// <summary>
        /// This CellRange is a class, so a variable of it can be null. ComponentOne's CellRange is
        /// a struct.
        /// </summary>
        private readonly C1FlexGridBase m_Grid;
        internal CellRange(C1FlexGridBase grid, int r1, int c1, int r2, int c2) { m_Grid = grid; r1_ = r1; c1_ = c1; r2_ = r2; c2_ = c2; }
        private readonly int r1_, c1_, r2_, c2_;
        /// <summary>
        /// These corners are read-only properties in this stub, while in ComponentOne's CellRange
        /// r1, c1, r2 and c2 are fields that code can assign.
        /// </summary>
        public int r1 { get { return r1_; } }
        public int c1 { get { return c1_; } }
        public int r2 { get { return r2_; } }
        public int c2 { get { return c2_; } }

        public CellStyle Style
        {
            get { return m_Grid.CellAt(r1_, c1_, false)?.Style; }
            set
            {
                for (int r = Math.Min(r1_, r2_); r <= Math.Max(r1_, r2_); r++)
                    for (int c = Math.Min(c1_, c2_); c <= Math.Max(c1_, c2_); c++)
                        m_Grid.CellAt(r, c, true).Style = value;
                m_Grid.Invalidate();
            }
        }
    }
}
