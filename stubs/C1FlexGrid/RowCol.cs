// Stands in for the ComponentOne FlexGrid rows, columns, tree nodes and their collections
// (RowCol, Row, Column, Node, RowColCollection, RowCollection, ColumnCollection, GridTree, GridGlyphs).
// Only the members that 010, 015, 016, 017 and 018 use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    /// <summary>What one cell holds besides its position.</summary>
    internal class Cell
    {
        public object Data;
        public object UserData;
        public Image Image;
        public CheckEnum Check;
        public CellStyle Style;
    }

    public abstract class RowCol
    {
        internal C1FlexGridBase m_Grid;
        internal int m_Index;
        private bool m_Visible = true;
        private bool m_Selected;
        private CellStyle m_Style;
        internal bool m_OwnStyle;

        internal RowCol(C1FlexGridBase grid) { m_Grid = grid; AllowEditing = true; }

        /// <summary>Current position in its collection.</summary>
        public int Index { get { return m_Index; } }
        public int SafeIndex { get { return m_Index; } }
        public object UserData { get; set; }
        public bool AllowEditing { get; set; }
        public Control Editor { get; set; }

        public bool Visible
        {
            get { return m_Visible; }
            set { if (m_Visible != value) { m_Visible = value; m_Grid.LayoutChanged(); } }
        }

        /// <summary>Selection mark of a row; a change raises the grid's SelChange.</summary>
        public bool Selected
        {
            get { return m_Selected; }
            set { if (m_Selected != value) { m_Selected = value; m_Grid.SelectionFlagsChanged(); } }
        }
        internal void SetSelectedQuiet(bool value) { m_Selected = value; }

        public CellStyle Style
        {
            get { return m_Style; }
            set { m_Style = value; m_OwnStyle = false; m_Grid.Invalidate(); }
        }

        /// <summary>This row's or column's own style (created on first use from its current style).</summary>
        public CellStyle StyleNew
        {
            get
            {
                if (!m_OwnStyle)
                {
                    m_Style = (m_Style ?? m_Grid.Styles.Normal).Clone();
                    m_OwnStyle = true;
                }
                m_Grid.Invalidate();
                return m_Style;
            }
        }

        internal abstract RowColCollection Collection { get; }

        /// <summary>Moves this row or column to another position.</summary>
        public void Move(int indexNew) { Collection.MoveItem(this, indexNew); }
    }

    public class Row : RowCol
    {
        internal readonly Dictionary<Column, Cell> m_Cells = new Dictionary<Column, Cell>();
        private Node m_Node;
        private bool m_IsNode;
        private int m_Height = -1;
        internal int m_Level;
        internal bool m_Expanded = true;

        internal Row(C1FlexGridBase grid) : base(grid) { }

        internal override RowColCollection Collection { get { return m_Grid.Rows; } }

        public object this[int col]
        {
            get { return m_Grid.GetData(m_Index, col); }
            set { m_Grid.SetData(m_Index, col, value); }
        }
        public object this[string colName]
        {
            get { return m_Grid.GetData(m_Index, colName); }
            set { m_Grid.SetData(m_Index, colName, value); }
        }

        /// <summary>Height in pixels; -1 uses Rows.DefaultSize.</summary>
        public int Height
        {
            get { return m_Height; }
            set { m_Height = value; m_Grid.LayoutChanged(); }
        }
        internal int HeightDisplay { get { return m_Height >= 0 ? m_Height : m_Grid.Rows.DefaultSize; } }

        public bool IsNode
        {
            get { return m_IsNode; }
            set { m_IsNode = value; m_Grid.LayoutChanged(); }
        }

        /// <summary>The tree node of this row (its level and expanded state).</summary>
        public Node Node { get { return m_Node ?? (m_Node = new Node(this)); } }
    }

    public class Column : RowCol
    {
        private string m_Name = "";
        private string m_Caption = "";
        private int m_Width = -1;

        internal Column(C1FlexGridBase grid) : base(grid)
        {
            AllowSorting = true;
            AllowResizing = true;
            AllowDragging = true;
            ImageAndText = true;
            ImageAlign = TextAlignEnum.LeftCenter;
            ImageAlignFixed = TextAlignEnum.LeftCenter;
        }

        internal override RowColCollection Collection { get { return m_Grid.Cols; } }

        public string Name { get { return m_Name; } set { m_Name = value ?? ""; } }

        /// <summary>Header text, held in the first fixed row.</summary>
        public string Caption
        {
            get { return m_Grid.Rows.Count > 0 && m_Grid.Rows.Fixed > 0 ? Convert.ToString(m_Grid.GetData(0, m_Index)) : m_Caption; }
            set
            {
                m_Caption = value;
                if (m_Grid.Rows.Count > 0 && m_Grid.Rows.Fixed > 0) m_Grid.SetData(0, m_Index, value);
            }
        }

        /// <summary>Width in pixels; -1 uses Cols.DefaultSize.</summary>
        public int Width
        {
            get { return m_Width; }
            set { m_Width = value; m_Grid.LayoutChanged(); }
        }
        internal int WidthDisplay { get { return !Visible ? 0 : m_Width >= 0 ? m_Width : m_Grid.Cols.DefaultSize; } }

        /// <summary>Display format for IFormattable values (dates, numbers).</summary>
        public string Format { get; set; }
        /// <summary>Values set into this column's cells are converted to this type.</summary>
        public Type DataType { get; set; }
        public SortFlags Sort { get; set; }
        public bool AllowSorting { get; set; }
        public bool AllowResizing { get; set; }
        public bool AllowDragging { get; set; }
        /// <summary>False shows only the image of cells that have one.</summary>
        public bool ImageAndText { get; set; }
        public TextAlignEnum? TextAlign { get; set; }
        public TextAlignEnum TextAlignFixed { get; set; }
        public TextAlignEnum ImageAlign { get; set; }
        public TextAlignEnum ImageAlignFixed { get; set; }
    }

    /// <summary>The tree side of a row: level, expanded state, children and moves of its subtree.</summary>
    public class Node
    {
        private readonly Row m_Row;
        internal Node(Row row) { m_Row = row; }

        private C1FlexGridBase Grid { get { return m_Row.m_Grid; } }

        public Row Row { get { return m_Row; } }

        public int Level
        {
            get { return m_Row.m_Level; }
            set { m_Row.m_Level = value; Grid.LayoutChanged(); }
        }

        public bool Expanded
        {
            get { return m_Row.m_Expanded; }
            set { m_Row.m_Expanded = value; Grid.LayoutChanged(); }
        }

        public Image Image
        {
            get { return Grid.Tree.GetImage(m_Row); }
            set { Grid.Tree.SetImage(m_Row, value); Grid.Invalidate(); }
        }

        /// <summary>Number of direct child nodes.</summary>
        public int Children { get { return ChildRows().Count; } }

        /// <summary>Index one past the last row of this node's subtree.</summary>
        internal int SubtreeEnd()
        {
            RowCollection rows = Grid.Rows;
            int i = m_Row.Index + 1;
            while (i < rows.Count && !(rows[i].IsNode && rows[i].m_Level <= m_Row.m_Level)) i++;
            return i;
        }

        internal List<Row> ChildRows()
        {
            var list = new List<Row>();
            RowCollection rows = Grid.Rows;
            int end = SubtreeEnd();
            for (int i = m_Row.Index + 1; i < end; i++)
                if (rows[i].IsNode && rows[i].m_Level == m_Row.m_Level + 1) list.Add(rows[i]);
            return list;
        }

        private Row Parent()
        {
            RowCollection rows = Grid.Rows;
            for (int i = m_Row.Index - 1; i >= rows.Fixed; i--)
                if (rows[i].IsNode && rows[i].m_Level < m_Row.m_Level) return rows[i];
            return null;
        }

        private Row PreviousSibling()
        {
            RowCollection rows = Grid.Rows;
            for (int i = m_Row.Index - 1; i >= rows.Fixed; i--)
            {
                if (!rows[i].IsNode) continue;
                if (rows[i].m_Level < m_Row.m_Level) return null;
                if (rows[i].m_Level == m_Row.m_Level) return rows[i];
            }
            return null;
        }

        /// <summary>Moves this node with its subtree (see NodeMoveEnum).</summary>
        public void Move(NodeMoveEnum how) { Move(how, null); }

        public void Move(NodeMoveEnum how, Node target)
        {
            RowCollection rows = Grid.Rows;
            int start = m_Row.Index, end = SubtreeEnd();
            List<Row> block = rows.m_Items.GetRange(start, end - start).ConvertAll(r => (Row)r);
            Row anchor;
            int delta = 0;
            bool before = false;
            switch (how)
            {
                case NodeMoveEnum.ChildOf:
                    if (target == null || (target.Row.Index >= start && target.Row.Index < end)) return;
                    delta = target.Level + 1 - Level;
                    anchor = target.Row;
                    break;
                case NodeMoveEnum.In:
                    anchor = Parent();
                    if (anchor == null) return;
                    delta = anchor.m_Level - Level;
                    break;
                // Every NodeMoveEnum value other than ChildOf and In ends up here and is treated
                // as a move up before the previous sibling. The library gives values such as Out,
                // Down, First and Last their own moves, so this stub does not. A node with no
                // earlier sibling at its level is left where it is.
                default:
                    anchor = PreviousSibling();
                    if (anchor == null) return;
                    before = true;
                    break;
            }
            foreach (Row r in block) r.m_Level += delta;
            rows.m_Items.RemoveRange(start, block.Count);
            rows.Renumber();
            // Positions are taken with the moved rows already out of the list.
            int at = before ? anchor.Index : anchor.Node.SubtreeEnd();
            rows.m_Items.InsertRange(at, block.ConvertAll(r => (RowCol)r));
            rows.Renumber();
            Grid.LayoutChanged();
        }

        /// <summary>Sorts the direct children of this node (each with its subtree) by two columns.</summary>
        public void Sort(SortFlags order, int col1, int col2)
        {
            Grid.SortBlocks(m_Row.Index + 1, SubtreeEnd(), m_Row.m_Level + 1, Grid.RowComparer(order, col1, col2));
            Grid.LayoutChanged();
        }

        /// <summary>Makes this node's row the cursor row.</summary>
        public void Select() { Grid.Select(m_Row.Index, Grid.Col < 0 ? 0 : Grid.Col); }

        /// <summary>Expands every parent and scrolls the row into view.</summary>
        public void EnsureVisible()
        {
            for (Row p = Parent(); p != null; p = p.Node.Parent()) p.m_Expanded = true;
            Grid.LayoutChanged();
            Grid.ShowCell(m_Row.Index, 0);
        }
    }

    public abstract class RowColCollection : IEnumerable
    {
        internal readonly C1FlexGridBase m_Grid;
        internal readonly List<RowCol> m_Items = new List<RowCol>();
        private int m_Fixed = 1;
        private int m_DefaultSize;

        internal RowColCollection(C1FlexGridBase grid, int defaultSize) { m_Grid = grid; m_DefaultSize = defaultSize; }

        internal abstract RowCol Create();

        public int Count
        {
            get { return m_Items.Count; }
            set
            {
                if (value < 0) value = 0;
                while (m_Items.Count > value) m_Items.RemoveAt(m_Items.Count - 1);
                while (m_Items.Count < value) m_Items.Add(Create());
                Renumber();
                m_Grid.StructureChanged();
            }
        }

        /// <summary>Number of leading header rows or columns.</summary>
        public int Fixed
        {
            get { return m_Fixed; }
            set { m_Fixed = value; m_Grid.LayoutChanged(); }
        }

        public int DefaultSize
        {
            get { return m_DefaultSize; }
            set { m_DefaultSize = value; m_Grid.LayoutChanged(); }
        }

        internal void Renumber() { for (int i = 0; i < m_Items.Count; i++) m_Items[i].m_Index = i; }

        public RowCol Insert(int index)
        {
            RowCol item = Create();
            m_Items.Insert(Math.Max(0, Math.Min(index, m_Items.Count)), item);
            Renumber();
            if (this is RowCollection) m_Grid.RowsShifted(index, 1);
            m_Grid.StructureChanged();
            return item;
        }

        public void Remove(int index)
        {
            m_Items.RemoveAt(index);
            Renumber();
            if (this is RowCollection) m_Grid.RowsShifted(index + 1, -1);
            m_Grid.StructureChanged();
        }

        public void RemoveRange(int index, int count)
        {
            if (count <= 0) return;
            m_Items.RemoveRange(index, count);
            Renumber();
            m_Grid.StructureChanged();
        }

        internal void MoveItem(RowCol item, int indexNew)
        {
            m_Items.Remove(item);
            m_Items.Insert(Math.Max(0, Math.Min(indexNew, m_Items.Count)), item);
            Renumber();
            m_Grid.LayoutChanged();
        }

        public IEnumerator GetEnumerator() { return new List<RowCol>(m_Items).GetEnumerator(); }
    }

    public class RowCollection : RowColCollection
    {
        internal RowCollection(C1FlexGridBase grid) : base(grid, 17) { }
        internal override RowCol Create() { return new Row(m_Grid); }

        public Row this[int index] { get { return (Row)m_Items[index]; } }

        public Row Add() { return Insert(Count); }
        public new Row Insert(int index) { return (Row)base.Insert(index); }
        public void Remove(Row row) { Remove(row.Index); }

        /// <summary>Inserts a node row at the given level.</summary>
        public Node InsertNode(int index, int level)
        {
            Row r = Insert(index);
            r.IsNode = true;
            r.m_Level = level;
            return r.Node;
        }

        /// <summary>The selected rows in grid order.</summary>
        public List<Row> Selected
        {
            get
            {
                var list = new List<Row>();
                foreach (RowCol r in m_Items) if (r.Selected) list.Add((Row)r);
                return list;
            }
        }
    }

    public class ColumnCollection : RowColCollection
    {
        internal ColumnCollection(C1FlexGridBase grid) : base(grid, 85) { }
        internal override RowCol Create() { return new Column(m_Grid); }

        public Column this[int index] { get { return (Column)m_Items[index]; } }

        /// <summary>The column with this name; throws when there is none.</summary>
        public Column this[string name]
        {
            get
            {
                int i = IndexOf(name);
                if (i < 0) throw new ArgumentException("Column not found: " + name);
                return (Column)m_Items[i];
            }
        }

        public int IndexOf(string name)
        {
            for (int i = 0; i < m_Items.Count; i++)
                if (string.Equals(((Column)m_Items[i]).Name, name, StringComparison.OrdinalIgnoreCase)) return i;
            return -1;
        }
    }

    /// <summary>Tree settings: the column that shows the outline, its images and line colour.</summary>
    public class GridTree
    {
        private readonly C1FlexGridBase m_Grid;
        private readonly Dictionary<Row, Image> m_Images = new Dictionary<Row, Image>();
        internal GridTree(C1FlexGridBase grid) { m_Grid = grid; Column = -1; LineColor = Color.Gray; Indent = 16; }

        public int Column { get; set; }
        public Color LineColor { get; set; }
        public Image NodeImageCollapsed { get; set; }
        public Image NodeImageExpanded { get; set; }
        public TreeStyleFlags Style { get; set; }
        public int Indent { get; set; }

        internal Image GetImage(Row r) { Image i; return m_Images.TryGetValue(r, out i) ? i : null; }
        internal void SetImage(Row r, Image i) { if (i == null) m_Images.Remove(r); else m_Images[r] = i; }
    }

    /// <summary>The grid's built-in small images.</summary>
    public class GridGlyphs
    {
        private readonly Dictionary<GlyphEnum, Image> m_Images = new Dictionary<GlyphEnum, Image>();

        public Image this[GlyphEnum glyph]
        {
            get
            {
                Image img;
                if (!m_Images.TryGetValue(glyph, out img)) m_Images[glyph] = img = Draw(glyph);
                return img;
            }
            set { m_Images[glyph] = value; }
        }

        private static Image Draw(GlyphEnum glyph)
        {
            var bmp = new Bitmap(9, 9);
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.Transparent);
                // Only Ascending and Descending get a drawn triangle. Any other glyph comes back
                // as a blank transparent 9 by 9 bitmap, which is also cached. The library supplies
                // its own image for each glyph.
                switch (glyph)
                {
                    case GlyphEnum.Ascending: g.FillPolygon(Brushes.Gray, new[] { new Point(0, 7), new Point(8, 7), new Point(4, 1) }); break;
                    case GlyphEnum.Descending: g.FillPolygon(Brushes.Gray, new[] { new Point(0, 1), new Point(8, 1), new Point(4, 7) }); break;
                }
            }
            return bmp;
        }
    }
}
