// Stands in for the ComponentOne FlexGrid control (C1.Win.C1FlexGrid.C1FlexGrid / C1FlexGridBase): an
// owner-drawn WinForms grid that holds typed cell data, user data, images, check boxes and styles per
// cell, rows and columns by name (ColumnInfo), named styles (StyleInfo), tree rows, sorting, selection
// modes, editing and the events the designers of 010, 015, 016, 017 and 018 wire. Only what they use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public class C1FlexGridBase : Control, ISupportInitialize
    {
        private readonly RowCollection m_Rows;
        private readonly ColumnCollection m_Cols;
        private readonly CellStyleCollection m_Styles;
        private readonly GridTree m_Tree;
        private readonly GridGlyphs m_Glyphs = new GridGlyphs();
        private readonly VScrollBar m_VScroll = new VScrollBar();
        private readonly HScrollBar m_HScroll = new HScrollBar();
        private readonly TextBox m_TextEditor = new TextBox { BorderStyle = BorderStyle.None, Visible = false };
        private readonly HashSet<Control> m_HookedEditors = new HashSet<Control>();

        private string m_ColumnInfo = "", m_StyleInfo = "";
        private int m_Row = -1, m_Col = -1, m_RowSel = -1, m_ColSel = -1;
        private int m_MouseRow = -1, m_MouseCol = -1;
        private int m_QuietSel, m_SelChangedWhileQuiet;
        private bool m_LayoutDirty = true;
        private List<int> m_DispRows = new List<int>();
        private int m_TopRow, m_ScrollX;
        private int m_SortCol = -1;
        private SortFlags m_SortOrder = SortFlags.None;
        private int m_ResizeCol = -1, m_ResizeStartX, m_ResizeStartW, m_HeaderPress = -1;
        private MouseButtons m_LastButton;
        private Point m_LastMouse;
        private Control m_Editor;
        private int m_EditRow = -1, m_EditCol = -1;
        private bool m_Finishing;
        private DropModeEnum m_DropMode;

        public C1FlexGridBase()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.Selectable | ControlStyles.StandardDoubleClick, true);
            m_Styles = new CellStyleCollection(this);
            m_Rows = new RowCollection(this);
            m_Cols = new ColumnCollection(this);
            m_Tree = new GridTree(this);
            m_Cols.Count = 10;
            m_Rows.Count = 50;
            AllowSorting = AllowSortingEnum.SingleColumn;
            HighLight = HighLightEnum.Always;
            SelectionMode = SelectionModeEnum.Default;
            BackColor = SystemColors.Window;
            m_VScroll.Visible = m_HScroll.Visible = false;
            m_VScroll.ValueChanged += delegate { m_TopRow = m_VScroll.Value; Invalidate(); };
            m_HScroll.ValueChanged += delegate { m_ScrollX = m_HScroll.Value; Invalidate(); };
            Controls.Add(m_VScroll);
            Controls.Add(m_HScroll);
            Controls.Add(m_TextEditor);
        }

        #region properties

        public RowCollection Rows { get { return m_Rows; } }
        public ColumnCollection Cols { get { return m_Cols; } }
        public CellStyleCollection Styles { get { return m_Styles; } }
        public GridTree Tree { get { return m_Tree; } }
        public GridGlyphs Glyphs { get { return m_Glyphs; } }

        public SelectionModeEnum SelectionMode { get; set; }
        public AllowSortingEnum AllowSorting { get; set; }
        /// <summary>
        /// AllowDragging is only stored here, so this stub never moves rows or columns with the
        /// mouse. C1FlexGrid lets the user drag columns or rows according to this setting.
        /// </summary>
        public AllowDraggingEnum AllowDragging { get; set; }
        /// <summary>
        /// FocusRect is only stored, and this stub never draws a focus rectangle. C1FlexGrid draws
        /// one around the cursor cell in the chosen style.
        /// </summary>
        public FocusRectEnum FocusRect { get; set; }
        public HighLightEnum HighLight { get; set; }
        /// <summary>
        /// ShowCellLabels is only stored, so this stub never pops up a label for truncated cell
        /// text. C1FlexGrid shows such labels when this is true.
        /// </summary>
        public bool ShowCellLabels { get; set; }

        private bool m_ExtendLastCol;
        public bool ExtendLastCol { get { return m_ExtendLastCol; } set { m_ExtendLastCol = value; LayoutChanged(); } }

        /// <summary>Manual: the control accepts OLE drops and leaves them to DragOver/DragDrop handlers.</summary>
        public DropModeEnum DropMode { get { return m_DropMode; } set { m_DropMode = value; AllowDrop = value != DropModeEnum.None; } }

        /// <summary>Cursor row and column; -1 when none.</summary>
        public int Row { get { return m_Row; } set { Select(value, m_Col < 0 ? m_Cols.Fixed : m_Col); } }
        public int Col { get { return m_Col; } set { Select(m_Row, value); } }
        /// <summary>
        /// RowSel and ColSel are read-only in this stub and always equal Row and Col after
        /// ChangeSelection. In C1FlexGrid both can be set to extend the selection to a range of
        /// cells.
        /// </summary>
        public int RowSel { get { return m_RowSel; } }
        public int ColSel { get { return m_ColSel; } }

        /// <summary>Row and column under the mouse at its last move or press; -1 when none.</summary>
        public int MouseRow { get { return m_MouseRow; } }
        public int MouseCol { get { return m_MouseCol; } }

        /// <summary>The active cell editor while a cell is edited, else null.</summary>
        public Control Editor { get { return m_Editor; } }

        /// <summary>Column layout: "count,fixed,0,0,0,defaultWidth,Columns:n{Prop:value;...}\t...".</summary>
        public string ColumnInfo
        {
            get { return m_ColumnInfo; }
            set { m_ColumnInfo = value ?? ""; ParseColumnInfo(m_ColumnInfo); }
        }

        /// <summary>Named styles: "Name{Prop:value;...}\t...".</summary>
        public string StyleInfo
        {
            get { return m_StyleInfo; }
            set { m_StyleInfo = value ?? ""; m_Styles.Parse(m_StyleInfo); }
        }

        public void BeginInit() { }
        public void EndInit() { LayoutChanged(); }

        #endregion

        #region events

        public event RowColEventHandler AfterEdit;
        public event RowColEventHandler AfterResizeColumn;
        public event SortColEventHandler AfterSort;
        public event RowColEventHandler BeforeCollapse;
        public event BeforeMouseDownEventHandler BeforeDoubleClick;
        public event BeforeMouseDownEventHandler BeforeMouseDown;
        public event RangeEventHandler BeforeSelChange;
        public event SortColEventHandler BeforeSort;
        public event RowColEventHandler CellChanged;
        public event EventHandler RowColChange;
        public event EventHandler SelChange;
        public event RowColEventHandler SetupEditor;
        public event ValidateEditEventHandler ValidateEdit;

        #endregion

        #region cell data

        internal Cell CellAt(int row, int col, bool create)
        {
            Row r = m_Rows[row];
            Column c = m_Cols[col];
            Cell cell;
            if (!r.m_Cells.TryGetValue(c, out cell) && create) r.m_Cells[c] = cell = new Cell();
            return cell;
        }

        public object this[int row, int col] { get { return GetData(row, col); } set { SetData(row, col, value); } }
        public object this[int row, string colName] { get { return GetData(row, colName); } set { SetData(row, colName, value); } }

        public object GetData(int row, int col) { return CellAt(row, col, false)?.Data; }
        public object GetData(int row, string colName) { return GetData(row, m_Cols[colName].Index); }

        /// <summary>Stores the value, converted to the column's DataType where it has one; raises CellChanged.</summary>
        public bool SetData(int row, int col, object value)
        {
            Type t = m_Cols[col].DataType;
            if (t != null && value != null && !t.IsInstanceOfType(value) && !(value is DBNull))
            {
                // A value that cannot be converted is stored unconverted, and SetData still
                // returns true. C1FlexGrid instead returns false and leaves the cell unchanged
                // when conversion to the column's DataType fails.
                try { value = Convert.ChangeType(value, t, CultureInfo.CurrentCulture); } catch (Exception) { }
            }
            CellAt(row, col, true).Data = value;
            Invalidate();
            CellChanged?.Invoke(this, new RowColEventArgs(row, col));
            return true;
        }
        public bool SetData(int row, string colName, object value) { return SetData(row, m_Cols[colName].Index, value); }

        public object GetUserData(int row, int col) { return CellAt(row, col, false)?.UserData; }
        public object GetUserData(int row, string colName) { return GetUserData(row, m_Cols[colName].Index); }
        public void SetUserData(int row, int col, object value) { CellAt(row, col, true).UserData = value; }
        public void SetUserData(int row, string colName, object value) { SetUserData(row, m_Cols[colName].Index, value); }

        public Image GetCellImage(int row, int col) { return CellAt(row, col, false)?.Image; }
        public void SetCellImage(int row, int col, Image image) { CellAt(row, col, true).Image = image; Invalidate(); }

        private bool IsBoolCell(int row, int col)
        {
            return m_Cols[col].DataType == typeof(bool) || GetData(row, col) is bool;
        }

        /// <summary>Check state: from the value in Boolean cells, else the cell's own check mark.</summary>
        public CheckEnum GetCellCheck(int row, int col)
        {
            if (IsBoolCell(row, col))
            {
                object v = GetData(row, col);
                return v == null ? CheckEnum.None : (bool)v ? CheckEnum.Checked : CheckEnum.Unchecked;
            }
            Cell c = CellAt(row, col, false);
            return c == null ? CheckEnum.None : c.Check;
        }

        public void SetCellCheck(int row, int col, CheckEnum check)
        {
            if (IsBoolCell(row, col)) { SetData(row, col, check == CheckEnum.None ? null : (object)(check == CheckEnum.Checked)); return; }
            CellAt(row, col, true).Check = check;
            Invalidate();
            CellChanged?.Invoke(this, new RowColEventArgs(row, col));
        }

        public CellRange GetCellRange(int row, int col) { return new CellRange(this, row, col, row, col); }
        public CellRange GetCellRange(int r1, int c1, int r2, int c2) { return new CellRange(this, r1, c1, r2, c2); }

        /// <summary>The text a cell shows: its value, formatted with the column's Format.</summary>
        public string GetDataDisplay(int row, int col)
        {
            object v = GetData(row, col);
            if (v == null) return "";
            string fmt = m_Cols[col].Format;
            if (!string.IsNullOrEmpty(fmt) && v is IFormattable && row >= m_Rows.Fixed) return ((IFormattable)v).ToString(fmt, CultureInfo.CurrentCulture);
            return Convert.ToString(v, CultureInfo.CurrentCulture);
        }

        #endregion

        #region sorting

        private static int CompareValues(object a, object b)
        {
            if (a == null || a is DBNull) return b == null || b is DBNull ? 0 : -1;
            if (b == null || b is DBNull) return 1;
            if (a.GetType() == b.GetType() && a is IComparable) return ((IComparable)a).CompareTo(b);
            if (a is IConvertible && b is IConvertible && !(a is string) && !(b is string))
            {
                try { return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b)); } catch (Exception) { }
            }
            return string.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.CurrentCulture);
        }

        internal IComparer<Row> RowComparer(SortFlags order, int col1, int col2)
        {
            int sign = (order & SortFlags.Descending) != 0 ? -1 : 1;
            return Comparer<Row>.Create((x, y) =>
            {
                int r = CompareValues(GetData(x.Index, col1), GetData(y.Index, col1));
                if (r == 0 && col2 != col1) r = CompareValues(GetData(x.Index, col2), GetData(y.Index, col2));
                return sign * r;
            });
        }

        /// <summary>
        /// Sorts the scrollable rows. With tree nodes shown, each group of sibling nodes is sorted and
        /// every node keeps its subtree below it; otherwise the rows are sorted as a flat list.
        /// </summary>
        private void SortRows(IComparer<Row> cmp)
        {
            int f = Math.Min(m_Rows.Fixed, m_Rows.Count);
            List<Row> nodes = m_Rows.m_Items.Skip(f).Cast<Row>().Where(r => r.IsNode).ToList();
            if (m_Tree.Column >= 0 && nodes.Count > 0)
            {
                SortBlocks(f, m_Rows.Count, nodes.Min(r => r.m_Level), cmp);
                foreach (Row r in nodes) SortBlocks(r.Index + 1, r.Node.SubtreeEnd(), r.m_Level + 1, cmp);
            }
            else
            {
                // Sorted as a copy: rows keep their old Index until the new order is written back.
                List<RowCol> sorted = m_Rows.m_Items.Skip(f).Cast<Row>().OrderBy(r => r, cmp).Cast<RowCol>().ToList();
                m_Rows.m_Items.RemoveRange(f, sorted.Count);
                m_Rows.m_Items.AddRange(sorted);
                m_Rows.Renumber();
            }
            LayoutChanged();
        }

        /// <summary>Within rows first..end-1, sorts the blocks that start at a node of the given level (a node with its subtree).</summary>
        internal void SortBlocks(int first, int end, int level, IComparer<Row> cmp)
        {
            if (first >= end) return;
            var blocks = new List<List<RowCol>>();
            var head = new List<RowCol>();
            for (int i = first; i < end; i++)
            {
                Row r = m_Rows[i];
                if (r.IsNode && r.m_Level == level) blocks.Add(new List<RowCol>());
                if (blocks.Count == 0) head.Add(r); else blocks[blocks.Count - 1].Add(r);
            }
            var result = new List<RowCol>(head);
            foreach (var b in blocks.OrderBy(b => (Row)b[0], cmp)) result.AddRange(b);
            m_Rows.m_Items.RemoveRange(first, end - first);
            m_Rows.m_Items.InsertRange(first, result);
            m_Rows.Renumber();
        }

        /// <summary>Sorts the scrollable rows by one column.</summary>
        public void Sort(SortFlags order, int col) { Sort(order, col, col); }
        public void Sort(SortFlags order, int col1, int col2) { SortRows(RowComparer(order, col1, col2)); }
        /// <summary>Sorts the scrollable rows with a comparer that receives Row objects.</summary>
        public void Sort(IComparer comparer) { SortRows(Comparer<Row>.Create((x, y) => comparer.Compare(x, y))); }

        private void HeaderSort(int col)
        {
            if (AllowSorting == AllowSortingEnum.None || !m_Cols[col].AllowSorting) return;
            SortFlags order = m_SortCol == col && m_SortOrder == SortFlags.Ascending ? SortFlags.Descending : SortFlags.Ascending;
            var e = new SortColEventArgs(col, order);
            BeforeSort?.Invoke(this, e);
            if (e.Cancel) { m_SortCol = -1; Invalidate(); return; }
            if (!e.Handled) Sort(e.Order, col);
            m_SortCol = col;
            m_SortOrder = e.Order;
            Invalidate();
            AfterSort?.Invoke(this, new SortColEventArgs(col, e.Order));
        }

        #endregion

        #region selection

        private bool RowMarks { get { return SelectionMode == SelectionModeEnum.ListBox || SelectionMode == SelectionModeEnum.Row; } }

        internal void SelectionFlagsChanged()
        {
            Invalidate();
            if (m_QuietSel > 0) m_SelChangedWhileQuiet++;
            else SelChange?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Moves the cursor to a cell; in row selection modes that row becomes the only selected one.</summary>
        public void Select(int row, int col) { ChangeSelection(row, col, Keys.None, false); }

        private void ChangeSelection(int row, int col, Keys modifiers, bool byUser)
        {
            if (row >= m_Rows.Count) row = m_Rows.Count - 1;
            if (col >= m_Cols.Count) col = m_Cols.Count - 1;
            if (byUser)
            {
                var e = new RangeEventArgs(new CellRange(this, m_Row, m_Col, m_RowSel, m_ColSel), new CellRange(this, row, col, row, col));
                BeforeSelChange?.Invoke(this, e);
                if (e.Cancel) return;
            }
            bool cursorMoved = row != m_Row || col != m_Col;
            m_QuietSel++;
            m_SelChangedWhileQuiet = 0;
            try
            {
                if (RowMarks && row >= m_Rows.Fixed)
                {
                    bool listBox = SelectionMode == SelectionModeEnum.ListBox;
                    if (listBox && (modifiers & Keys.Control) != 0) m_Rows[row].Selected = !m_Rows[row].Selected;
                    else
                    {
                        int a = row, b = row;
                        if (listBox && (modifiers & Keys.Shift) != 0 && m_Row >= m_Rows.Fixed) { a = Math.Min(m_Row, row); b = Math.Max(m_Row, row); }
                        foreach (RowCol r in m_Rows.m_Items) r.Selected = r.Index >= a && r.Index <= b && r.Index >= m_Rows.Fixed;
                    }
                }
                m_Row = m_RowSel = row;
                m_Col = m_ColSel = col;
            }
            finally { m_QuietSel--; }
            Invalidate();
            if (cursorMoved) RowColChange?.Invoke(this, EventArgs.Empty);
            if (cursorMoved || m_SelChangedWhileQuiet > 0) SelChange?.Invoke(this, EventArgs.Empty);
            if (row >= 0) ShowCell(row, Math.Max(col, 0));
        }

        #endregion

        #region layout

        internal void LayoutChanged() { m_LayoutDirty = true; Invalidate(); }

        /// <summary>Keeps the cursor on its row when rows from index on move by the count.</summary>
        internal void RowsShifted(int index, int by)
        {
            if (m_Row >= index) m_Row += by;
            if (m_RowSel >= index) m_RowSel += by;
        }

        internal void StructureChanged()
        {
            if (m_Row >= m_Rows.Count) m_Row = m_RowSel = -1;
            if (m_Col >= m_Cols.Count) m_Col = m_ColSel = -1;
            LayoutChanged();
        }

        private void EnsureLayout()
        {
            if (!m_LayoutDirty) return;
            m_LayoutDirty = false;
            // Displayed rows: visible and not inside a collapsed node.
            var disp = new List<int>();
            var stack = new List<KeyValuePair<int, bool>>();     // open nodes: level, collapsed
            int treeCol = m_Tree.Column;
            for (int i = m_Rows.Fixed; i < m_Rows.Count; i++)
            {
                Row r = m_Rows[i];
                if (r.IsNode && treeCol >= 0)
                    while (stack.Count > 0 && stack[stack.Count - 1].Key >= r.m_Level) stack.RemoveAt(stack.Count - 1);
                bool hidden = treeCol >= 0 && stack.Any(s => s.Value);
                if (r.IsNode && treeCol >= 0) stack.Add(new KeyValuePair<int, bool>(r.m_Level, !r.m_Expanded));
                if (!hidden && r.Visible) disp.Add(i);
            }
            m_DispRows = disp;
            UpdateScrollBars();
        }

        private int FixedHeight { get { int h = 0; for (int i = 0; i < m_Rows.Fixed && i < m_Rows.Count; i++) if (m_Rows[i].Visible) h += m_Rows[i].HeightDisplay; return h; } }

        private int FixedWidth { get { int w = 0; for (int i = 0; i < m_Cols.Fixed && i < m_Cols.Count; i++) w += m_Cols[i].WidthDisplay; return w; } }

        private int ScrollColsWidth { get { int w = 0; for (int i = m_Cols.Fixed; i < m_Cols.Count; i++) w += m_Cols[i].WidthDisplay; return w; } }

        private int DataWidth { get { return ClientSize.Width - (m_VScroll.Visible ? m_VScroll.Width : 0); } }
        private int DataHeight { get { return ClientSize.Height - (m_HScroll.Visible ? m_HScroll.Height : 0); } }

        private int RowsFit { get { return Math.Max(1, (DataHeight - FixedHeight) / Math.Max(1, m_Rows.DefaultSize)); } }

        private void UpdateScrollBars()
        {
            int sb = SystemInformation.VerticalScrollBarWidth;
            m_HScroll.Visible = FixedWidth + ScrollColsWidth > ClientSize.Width - sb && ClientSize.Width > 0;
            m_VScroll.Visible = m_DispRows.Count > RowsFit;
            m_VScroll.Bounds = new Rectangle(ClientSize.Width - sb, 0, sb, Math.Max(0, DataHeight));
            m_HScroll.Bounds = new Rectangle(0, ClientSize.Height - SystemInformation.HorizontalScrollBarHeight, Math.Max(0, DataWidth), SystemInformation.HorizontalScrollBarHeight);
            int maxTop = Math.Max(0, m_DispRows.Count - RowsFit);
            m_VScroll.Minimum = 0;
            m_VScroll.LargeChange = RowsFit;
            m_VScroll.Maximum = maxTop + RowsFit - 1;
            m_TopRow = Math.Max(0, Math.Min(m_TopRow, maxTop));
            if (m_VScroll.Value != m_TopRow) m_VScroll.Value = m_TopRow;
            int maxX = Math.Max(0, ScrollColsWidth - (DataWidth - FixedWidth));
            m_HScroll.LargeChange = Math.Max(1, DataWidth - FixedWidth);
            m_HScroll.Maximum = maxX + m_HScroll.LargeChange - 1;
            m_ScrollX = Math.Max(0, Math.Min(m_ScrollX, maxX));
            if (m_HScroll.Value != m_ScrollX) m_HScroll.Value = m_ScrollX;
        }

        protected override void OnResize(EventArgs e) { base.OnResize(e); LayoutChanged(); }

        /// <summary>Left edge and width of each column on screen, with ExtendLastCol applied.</summary>
        private void ColumnBounds(out int[] x, out int[] w)
        {
            int n = m_Cols.Count;
            x = new int[n];
            w = new int[n];
            int pos = 0, lastVisible = -1;
            for (int c = 0; c < n; c++)
            {
                w[c] = m_Cols[c].WidthDisplay;
                if (c == m_Cols.Fixed) pos -= m_ScrollX;
                x[c] = pos;
                pos += w[c];
                if (w[c] > 0) lastVisible = c;
            }
            if (m_ExtendLastCol && lastVisible >= 0 && pos < DataWidth) w[lastVisible] += DataWidth - pos;
        }

        /// <summary>Top edge of each displayed row on screen (fixed rows first), by row index.</summary>
        private List<KeyValuePair<int, int>> RowBounds()
        {
            var list = new List<KeyValuePair<int, int>>();
            int y = 0;
            for (int i = 0; i < m_Rows.Fixed && i < m_Rows.Count; i++)
                if (m_Rows[i].Visible) { list.Add(new KeyValuePair<int, int>(i, y)); y += m_Rows[i].HeightDisplay; }
            for (int p = m_TopRow; p < m_DispRows.Count && y < DataHeight; p++)
            {
                list.Add(new KeyValuePair<int, int>(m_DispRows[p], y));
                y += m_Rows[m_DispRows[p]].HeightDisplay;
            }
            return list;
        }

        public HitTestInfo HitTest(Point pt) { return HitTest(pt.X, pt.Y); }

        public HitTestInfo HitTest(int x, int y)
        {
            EnsureLayout();
            int row = -1, col = -1;
            foreach (var rb in RowBounds())
                if (y >= rb.Value && y < rb.Value + m_Rows[rb.Key].HeightDisplay) { row = rb.Key; break; }
            int[] cx, cw;
            ColumnBounds(out cx, out cw);
            int fw = FixedWidth;
            for (int c = 0; c < cx.Length; c++)
            {
                if (cw[c] <= 0 || (c >= m_Cols.Fixed && x < fw)) continue;
                if (x >= cx[c] && x < cx[c] + cw[c]) { col = c; break; }
            }
            if (x >= DataWidth || y >= DataHeight) row = col = -1;
            return new HitTestInfo(row, col, x, y);
        }

        private Rectangle CellRect(int row, int col)
        {
            int[] cx, cw;
            ColumnBounds(out cx, out cw);
            foreach (var rb in RowBounds())
                if (rb.Key == row) return new Rectangle(cx[col], rb.Value, cw[col], m_Rows[row].HeightDisplay);
            return Rectangle.Empty;
        }

        /// <summary>Scrolls so that the row is shown.</summary>
        public void ShowCell(int row, int col)
        {
            // Only the row is brought into view and the col argument is ignored. C1FlexGrid also
            // scrolls horizontally so that the column is shown.
            EnsureLayout();
            int p = m_DispRows.IndexOf(row);
            if (p < 0) return;
            if (p < m_TopRow) m_TopRow = p;
            else if (p >= m_TopRow + RowsFit) m_TopRow = p - RowsFit + 1;
            UpdateScrollBars();
            Invalidate();
        }

        /// <summary>Makes the row tall enough for the lines of its texts.</summary>
        public void AutoSizeRow(int row)
        {
            int lines = 1;
            for (int c = 0; c < m_Cols.Count; c++)
                if (m_Cols[c].Visible) lines = Math.Max(lines, GetDataDisplay(row, c).Split('\n').Length);
            // The height is an estimate, not a measurement: the most text lines in any visible
            // column times the font height of column 0's style, plus 4 pixels. For example, 3
            // lines at a font height of 13 give 43. A result not above DefaultSize resets the row
            // to the default height (-1). C1FlexGrid measures the text, including wrapping.
            int h = lines * StyleFor(row, 0).Font.Height + 4;
            m_Rows[row].Height = h > m_Rows.DefaultSize ? h : -1;
        }

        #endregion

        #region painting

        private CellStyle StyleFor(int row, int col)
        {
            Cell cell = CellAt(row, col, false);
            CellStyle s = cell?.Style ?? m_Rows[row].Style ?? m_Cols[col].Style;
            if (s != null) return s;
            return row < m_Rows.Fixed || col < m_Cols.Fixed ? m_Styles.Fixed : m_Styles.Normal;
        }

        private bool HasChildren(int row)
        {
            return row + 1 < m_Rows.Count && (!m_Rows[row + 1].IsNode || m_Rows[row + 1].m_Level > m_Rows[row].m_Level);
        }

        private Rectangle TreeButtonRect(int row, Rectangle cell)
        {
            int indent = Math.Max(0, m_Rows[row].m_Level) * m_Tree.Indent;
            return new Rectangle(cell.X + indent + 3, cell.Y + (cell.Height - 9) / 2, 9, 9);
        }

        private static Rectangle Align(Rectangle box, Size size, TextAlignEnum a)
        {
            string n = a.ToString();
            int x = n.StartsWith("Center") ? box.X + (box.Width - size.Width) / 2 : n.StartsWith("Right") ? box.Right - size.Width - 2 : box.X + 2;
            return new Rectangle(x, box.Y + (box.Height - size.Height) / 2, size.Width, size.Height);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            EnsureLayout();
            Graphics g = e.Graphics;
            g.Clear(BackColor);
            int[] cx, cw;
            ColumnBounds(out cx, out cw);
            int fw = FixedWidth;
            foreach (var rb in RowBounds())
            {
                int r = rb.Key;
                for (int pass = 0; pass < 2; pass++)      // scrollable columns first, fixed ones on top
                    for (int c = 0; c < m_Cols.Count; c++)
                    {
                        if (cw[c] <= 0 || (pass == 0) != (c >= m_Cols.Fixed)) continue;
                        Rectangle rc = new Rectangle(cx[c], rb.Value, cw[c], m_Rows[r].HeightDisplay);
                        if (rc.Right <= (pass == 0 ? fw : 0) || rc.X >= DataWidth) continue;
                        g.SetClip(Rectangle.Intersect(new Rectangle(pass == 0 ? fw : 0, 0, DataWidth, DataHeight), rc));
                        PaintCell(g, r, c, rc);
                    }
            }
            g.ResetClip();
        }

        private void PaintCell(Graphics g, int r, int c, Rectangle rc)
        {
            bool isFixed = r < m_Rows.Fixed || c < m_Cols.Fixed;
            CellStyle st = StyleFor(r, c);
            Color back = st.BackColor, fore = st.ForeColor;
            // Highlighting follows only each row's Selected flag, which ChangeSelection sets only
            // in ListBox and Row modes. In other selection modes this stub highlights nothing,
            // while C1FlexGrid highlights the selected cell range.
            if (!isFixed && m_Rows[r].Selected && HighLight != HighLightEnum.Never && (HighLight == HighLightEnum.Always || Focused))
            {
                back = m_Styles.Highlight.BackColor;
                fore = m_Styles.Highlight.ForeColor;
            }
            using (var br = new SolidBrush(back)) g.FillRectangle(br, rc);
            using (var pen = new Pen(isFixed ? SystemColors.ControlDark : Color.LightGray))
            {
                g.DrawLine(pen, rc.Right - 1, rc.Y, rc.Right - 1, rc.Bottom - 1);
                g.DrawLine(pen, rc.X, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1);
            }
            Rectangle content = rc;
            Column col = m_Cols[c];
            if (!isFixed && c == m_Tree.Column)
            {
                Row row = m_Rows[r];
                Rectangle btn = TreeButtonRect(r, rc);
                if (row.IsNode && HasChildren(r))
                {
                    Image img = row.m_Expanded ? m_Tree.NodeImageExpanded : m_Tree.NodeImageCollapsed;
                    if (img != null) g.DrawImage(img, btn);
                    else
                    {
                        using (var pen = new Pen(m_Tree.LineColor)) g.DrawRectangle(pen, btn.X, btn.Y, 8, 8);
                        g.DrawLine(Pens.Black, btn.X + 2, btn.Y + 4, btn.X + 6, btn.Y + 4);
                        if (!row.m_Expanded) g.DrawLine(Pens.Black, btn.X + 4, btn.Y + 2, btn.X + 4, btn.Y + 6);
                    }
                }
                int left = btn.Right + 3;
                Image nodeImg = m_Tree.GetImage(row);
                if (nodeImg != null) { g.DrawImage(nodeImg, left, rc.Y + (rc.Height - 16) / 2, 16, 16); left += 18; }
                content = new Rectangle(left, rc.Y, Math.Max(0, rc.Right - left), rc.Height);
            }
            Cell cell = CellAt(r, c, false);
            TextAlignEnum imgAlign = isFixed ? col.ImageAlignFixed : col.ImageAlign;
            CheckEnum chk = GetCellCheck(r, c);
            if (chk != CheckEnum.None && !isFixed)
            {
                Rectangle box = Align(content, new Size(13, 13), imgAlign == TextAlignEnum.LeftCenter ? TextAlignEnum.CenterCenter : imgAlign);
                ControlPaint.DrawCheckBox(g, box, chk == CheckEnum.Checked ? ButtonState.Checked | ButtonState.Flat : ButtonState.Flat);
                if (IsBoolCell(r, c)) return;
                content = new Rectangle(box.Right + 2, content.Y, Math.Max(0, content.Right - box.Right - 2), content.Height);
            }
            if (cell?.Image != null)
            {
                Size sz = new Size(Math.Min(cell.Image.Width, content.Width), Math.Min(cell.Image.Height, content.Height));
                Rectangle ir = Align(content, sz, imgAlign);
                g.DrawImage(cell.Image, ir);
                if (!col.ImageAndText) return;
                if (ir.X <= content.X + 2) content = new Rectangle(ir.Right + 2, content.Y, Math.Max(0, content.Right - ir.Right - 2), content.Height);
                else content.Width = Math.Max(0, ir.X - content.X);
            }
            if (!isFixed && IsBoolCell(r, c)) return;
            string text = GetDataDisplay(r, c);
            if (text.Length == 0) return;
            TextAlignEnum ta = isFixed ? col.TextAlignFixed : col.TextAlign ?? st.TextAlign;
            string n = ta.ToString();
            using (var sf = new StringFormat())
            using (var br = new SolidBrush(fore))
            {
                sf.Alignment = n.StartsWith("Center") ? StringAlignment.Center : n.StartsWith("Right") ? StringAlignment.Far : StringAlignment.Near;
                sf.LineAlignment = n.EndsWith("Top") ? StringAlignment.Near : n.EndsWith("Bottom") ? StringAlignment.Far : StringAlignment.Center;
                sf.Trimming = StringTrimming.EllipsisCharacter;
                if (!st.WordWrap) sf.FormatFlags |= StringFormatFlags.NoWrap;
                content.Inflate(-2, 0);
                g.DrawString(text, st.Font, br, content, sf);
            }
            if (r == 0 && c == m_SortCol && m_SortOrder != SortFlags.None)
                g.DrawImage(m_Glyphs[m_SortOrder == SortFlags.Descending ? GlyphEnum.Descending : GlyphEnum.Ascending], rc.Right - 12, rc.Y + (rc.Height - 9) / 2);
        }

        #endregion

        #region mouse and keyboard

        private bool CanEdit(int row, int col)
        {
            return row >= m_Rows.Fixed && col >= m_Cols.Fixed && row < m_Rows.Count && col < m_Cols.Count
                && m_Cols[col].AllowEditing && m_Rows[row].AllowEditing && m_Cols[col].Visible;
        }

        private void ToggleCheck(int row, int col)
        {
            CheckEnum chk = GetCellCheck(row, col);
            SetCellCheck(row, col, chk == CheckEnum.Checked ? CheckEnum.Unchecked : CheckEnum.Checked);
            AfterEdit?.Invoke(this, new RowColEventArgs(row, col));
        }

        private int ResizeColAt(Point p)
        {
            int[] cx, cw;
            ColumnBounds(out cx, out cw);
            for (int c = 0; c < cx.Length; c++)
                if (cw[c] > 0 && m_Cols[c].AllowResizing && Math.Abs(p.X - (cx[c] + cw[c])) <= 3) return c;
            return -1;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            HitTestInfo hit = HitTest(e.Location);
            m_MouseRow = hit.Row;
            m_MouseCol = hit.Column;
            if (m_ResizeCol >= 0)
                m_Cols[m_ResizeCol].Width = Math.Max(1, m_ResizeStartW + e.X - m_ResizeStartX);
            else
                Cursor = hit.Row >= 0 && hit.Row < m_Rows.Fixed && ResizeColAt(e.Location) >= 0 ? Cursors.VSplit : Cursors.Default;
            base.OnMouseMove(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (m_Editor != null) FinishEditing(false);
            if (CanFocus) Focus();
            HitTestInfo hit = HitTest(e.Location);
            m_MouseRow = hit.Row;
            m_MouseCol = hit.Column;
            m_LastButton = e.Button;
            m_LastMouse = e.Location;
            var before = new BeforeMouseDownEventArgs(e.Button, e.Clicks, e.X, e.Y);
            BeforeMouseDown?.Invoke(this, before);
            if (!before.Cancel && e.Button == MouseButtons.Left && hit.Row >= 0)
            {
                m_HeaderPress = -1;
                if (hit.Row < m_Rows.Fixed)
                {
                    int rc = ResizeColAt(e.Location);
                    if (rc >= 0) { m_ResizeCol = rc; m_ResizeStartX = e.X; m_ResizeStartW = m_Cols[rc].WidthDisplay; }
                    else m_HeaderPress = hit.Column;
                }
                else if (hit.Column >= 0)
                {
                    Rectangle cell = CellRect(hit.Row, hit.Column);
                    Row row = m_Rows[hit.Row];
                    if (hit.Column == m_Tree.Column && row.IsNode && HasChildren(hit.Row) && TreeButtonRect(hit.Row, cell).Contains(e.Location))
                    {
                        var args = new RowColEventArgs(hit.Row, hit.Column);
                        BeforeCollapse?.Invoke(this, args);
                        if (!args.Cancel) row.Node.Expanded = !row.m_Expanded;
                    }
                    else
                    {
                        if (e.Clicks == 1 && CanEdit(hit.Row, hit.Column) && GetCellCheck(hit.Row, hit.Column) != CheckEnum.None) ToggleCheck(hit.Row, hit.Column);
                        ChangeSelection(hit.Row, hit.Column, ModifierKeys, true);
                    }
                }
            }
            base.OnMouseDown(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (m_ResizeCol >= 0)
            {
                int c = m_ResizeCol;
                m_ResizeCol = -1;
                AfterResizeColumn?.Invoke(this, new RowColEventArgs(-1, c));
            }
            else if (m_HeaderPress >= 0)
            {
                HitTestInfo hit = HitTest(e.Location);
                int c = m_HeaderPress;
                m_HeaderPress = -1;
                if (hit.Column == c && hit.Row >= 0 && hit.Row < m_Rows.Fixed) HeaderSort(c);
            }
            base.OnMouseUp(e);
        }

        protected override void OnDoubleClick(EventArgs e)
        {
            var before = new BeforeMouseDownEventArgs(m_LastButton, 2, m_LastMouse.X, m_LastMouse.Y);
            BeforeDoubleClick?.Invoke(this, before);
            if (!before.Cancel && m_MouseRow >= m_Rows.Fixed && CanEdit(m_Row, m_Col) && GetCellCheck(m_Row, m_Col) == CheckEnum.None)
                StartEditing(m_Row, m_Col);
            base.OnDoubleClick(e);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            EnsureLayout();
            m_TopRow -= e.Delta / 120 * 3;
            UpdateScrollBars();
            Invalidate();
            base.OnMouseWheel(e);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up: case Keys.Down: case Keys.Left: case Keys.Right: case Keys.Home: case Keys.End: case Keys.PageUp: case Keys.PageDown: return true;
            }
            return base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled) return;
            EnsureLayout();
            int p = m_DispRows.IndexOf(m_Row), target = -1;
            // Left and Right are accepted by IsInputKey but never move the cursor column, because
            // this switch handles only row moves, F2 and Space. C1FlexGrid moves the cursor
            // between columns with these keys.
            switch (e.KeyCode)
            {
                case Keys.Up: target = p - 1; break;
                case Keys.Down: target = p + 1; break;
                case Keys.PageUp: target = p - RowsFit; break;
                case Keys.PageDown: target = p + RowsFit; break;
                case Keys.Home: target = 0; break;
                case Keys.End: target = m_DispRows.Count - 1; break;
                case Keys.F2: StartEditing(); return;
                case Keys.Space:
                    if (CanEdit(m_Row, m_Col) && GetCellCheck(m_Row, m_Col) != CheckEnum.None) ToggleCheck(m_Row, m_Col);
                    return;
                default: return;
            }
            if (m_DispRows.Count == 0) return;
            target = Math.Max(0, Math.Min(target, m_DispRows.Count - 1));
            ChangeSelection(m_DispRows[target], Math.Max(m_Col, m_Cols.Fixed), e.Modifiers, true);
            e.Handled = true;
        }

        protected override void OnGotFocus(EventArgs e) { base.OnGotFocus(e); Invalidate(); }
        protected override void OnLostFocus(EventArgs e) { base.OnLostFocus(e); Invalidate(); }

        #endregion

        #region editing

        /// <summary>Opens the editor on the cursor cell.</summary>
        public bool StartEditing() { return StartEditing(m_Row, m_Col); }

        public bool StartEditing(int row, int col)
        {
            if (m_Editor != null) FinishEditing(false);
            if (!CanEdit(row, col)) return false;
            Control ed = m_Rows[row].Editor ?? m_Cols[col].Editor ?? m_TextEditor;
            ShowCell(row, col);
            EnsureLayout();
            Rectangle rc = CellRect(row, col);
            if (rc.IsEmpty) return false;
            m_Editor = ed;
            m_EditRow = row;
            m_EditCol = col;
            ed.Text = GetDataDisplay(row, col);
            if (ed.Parent != this) Controls.Add(ed);
            if (m_HookedEditors.Add(ed))
            {
                ed.KeyDown += Editor_KeyDown;
                ed.Leave += delegate { if (m_Editor == ed) FinishEditing(false); };
            }
            SetupEditor?.Invoke(this, new RowColEventArgs(row, col));
            ed.Bounds = rc;
            ed.Visible = true;
            ed.BringToFront();
            ed.Focus();
            TextBox tb = ed as TextBox;
            if (tb != null) tb.SelectAll();
            return true;
        }

        private void Editor_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter) { FinishEditing(false); e.Handled = true; }
            else if (e.KeyCode == Keys.Escape) { FinishEditing(true); e.Handled = true; }
        }

        /// <summary>Closes the editor. Unless cancelled, ValidateEdit runs and the editor text is stored.</summary>
        public void FinishEditing(bool cancel)
        {
            if (m_Editor == null || m_Finishing) return;
            m_Finishing = true;
            try
            {
                Control ed = m_Editor;
                int row = m_EditRow, col = m_EditCol;
                bool store = !cancel;
                if (store)
                {
                    var v = new ValidateEditEventArgs(row, col);
                    ValidateEdit?.Invoke(this, v);
                    store = !v.Cancel;
                    if (store && row < m_Rows.Count && col < m_Cols.Count) SetData(row, col, ed.Text);
                }
                m_Editor = null;
                ed.Visible = false;
                if (CanFocus) Focus();
                if (store) AfterEdit?.Invoke(this, new RowColEventArgs(row, col));
            }
            finally { m_Finishing = false; }
        }

        #endregion

        #region column layout text

        private void ParseColumnInfo(string info)
        {
            int at = info.IndexOf("Columns:", StringComparison.Ordinal);
            string[] head = (at >= 0 ? info.Substring(0, at) : info).Split(',');
            int n;
            if (head.Length > 0 && int.TryParse(head[0], out n)) m_Cols.Count = n;
            if (head.Length > 1 && int.TryParse(head[1], out n)) m_Cols.Fixed = n;
            if (head.Length > 5 && int.TryParse(head[5], out n)) m_Cols.DefaultSize = n;
            if (at < 0) return;
            foreach (string entry in info.Substring(at + 8).Split('\t'))
            {
                int open = entry.IndexOf('{'), close = entry.LastIndexOf('}');
                if (open <= 0 || close < open || !int.TryParse(entry.Substring(0, open), out n) || n >= m_Cols.Count) continue;
                Column col = m_Cols[n];
                foreach (string part in entry.Substring(open + 1, close - open - 1).Split(';'))
                {
                    int p = part.IndexOf(':');
                    if (p <= 0) continue;
                    string key = part.Substring(0, p), val = part.Substring(p + 1).Trim('"');
                    bool b = string.Equals(val, "True", StringComparison.OrdinalIgnoreCase);
                    TextAlignEnum ta;
                    Enum.TryParse(val, out ta);
                    switch (key)
                    {
                        case "Width": col.Width = int.Parse(val, CultureInfo.InvariantCulture); break;
                        case "Name": col.Name = val; break;
                        case "Caption": col.Caption = val; break;
                        case "Visible": col.Visible = b; break;
                        case "AllowSorting": col.AllowSorting = b; break;
                        case "AllowEditing": col.AllowEditing = b; break;
                        case "AllowResizing": col.AllowResizing = b; break;
                        case "AllowDragging": col.AllowDragging = b; break;
                        case "DataType": col.DataType = Type.GetType(val); break;
                        case "Format": col.Format = val; break;
                        case "TextAlign": col.TextAlign = ta; break;
                        case "TextAlignFixed": col.TextAlignFixed = ta; break;
                        case "ImageAlign": col.ImageAlign = ta; break;
                        case "ImageAlignFixed": col.ImageAlignFixed = ta; break;
                    }
                }
            }
            LayoutChanged();
        }

        #endregion
    }

    public class C1FlexGrid : C1FlexGridBase
    {
    }
}
