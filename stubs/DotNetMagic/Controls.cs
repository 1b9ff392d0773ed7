// Stands in for the DotNetMagic tab control, tab page and title bar (namespaces Crownwood.DotNetMagic.Controls
// and Crownwood.DotNetMagic.Common), built on the WinForms TabControl and an owner-drawn bar. Only the
// members that 010_PWCATALOGUE and 015_PWMonitor use.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Common
{
    public enum LayoutDirection { Vertical = 0, Horizontal = 1 }
}

namespace Crownwood.DotNetMagic.Controls
{
    using Crownwood.DotNetMagic.Common;

    public enum OfficeStyle { Light = 0, DarkEnhanced = 5 }
    /// <summary>Any value but None fills the bar with a gradient from BackColor to GradientActiveColor.</summary>
    public enum GradientColoring { None = 0 }
    /// <summary>The gradient's angle in degrees.</summary>
    public enum GradientDirection { LeftToRight = 0 }
    public enum ArrowButton { None = 0, UpArrow = 1, DownArrow = 2, LeftArrow = 3, RightArrow = 4 }

    /// <summary>A tab page whose tab text is its Title.</summary>
    public class TabPage : System.Windows.Forms.TabPage
    {
        public string Title { get { return Text; } set { Text = value; } }
        public string ToolTip { get { return ToolTipText; } set { ToolTipText = value; } }
        public Color InactiveBackColor { get; set; }
        public Color InactiveTextBackColor { get; set; }
        public Color InactiveTextColor { get; set; }
        public Color SelectBackColor { get; set; }
        public Color SelectTextBackColor { get; set; }
        public Color SelectTextColor { get; set; }

        /// <summary>True when the page is the one shown by its tab control; setting True shows it.</summary>
        public bool Selected
        {
            get { var tc = Parent as System.Windows.Forms.TabControl; return tc != null && tc.SelectedTab == this; }
            set { var tc = Parent as System.Windows.Forms.TabControl; if (value && tc != null) tc.SelectedTab = this; }
        }
    }

    public class TabControl : System.Windows.Forms.TabControl
    {
        /// <summary>
        /// This flag is only stored, and the WinForms TabControl underneath offers no tab dragging.
        /// When DotNetMagic's tab control has the flag set, the user can drag its tabs to reorder
        /// them.
        /// </summary>
        public bool AllowDragReorder { get; set; }
        public bool OfficeDockSides { get; set; }
        public OfficeStyle OfficeStyle { get; set; }
        public bool ShowDropSelect { get; set; }
        public bool TextTips { get { return ShowToolTips; } set { ShowToolTips = value; } }

        /// <summary>Tabs on top (True) or at the bottom.</summary>
        public bool PositionTop
        {
            get { return Alignment == TabAlignment.Top; }
            set { Alignment = value ? TabAlignment.Top : TabAlignment.Bottom; }
        }

        public new TabPage SelectedTab
        {
            get { return base.SelectedTab as TabPage; }
            set { base.SelectedTab = value; }
        }
    }

    /// <summary>A caption bar with an optional arrow button; clicking the button raises ButtonClick.</summary>
    public class TitleBar : Control
    {
        private ArrowButton m_Arrow = ArrowButton.None;

        public event EventHandler ButtonClick;

        public TitleBar()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
        }

        public LayoutDirection Direction { get; set; }
        public Color GradientActiveColor { get; set; }
        public GradientColoring GradientColoring { get; set; }
        public GradientDirection GradientDirection { get; set; }
        public Color MouseOverColor { get; set; }
        public StringAlignment TextAlignment { get; set; }
        public ArrowButton ArrowButton { get { return m_Arrow; } set { m_Arrow = value; Invalidate(); } }

        private Rectangle ButtonRect
        {
            get { int s = Math.Min(Math.Min(Width, Height), 18); return new Rectangle(0, 0, s, s); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle rc = ClientRectangle;
            if (rc.Width <= 0 || rc.Height <= 0) return;
            if (GradientColoring != GradientColoring.None && !GradientActiveColor.IsEmpty)
                using (var br = new LinearGradientBrush(rc, BackColor, GradientActiveColor, (float)(int)GradientDirection))
                    e.Graphics.FillRectangle(br, rc);
            else
                using (var br = new SolidBrush(BackColor)) e.Graphics.FillRectangle(br, rc);
            Rectangle text = rc;
            if (m_Arrow != ArrowButton.None)
            {
                Rectangle b = ButtonRect;
                Point c = new Point(b.X + b.Width / 2, b.Y + b.Height / 2);
                Point[] tri;
                switch (m_Arrow)
                {
                    case ArrowButton.UpArrow: tri = new[] { new Point(c.X - 4, c.Y + 2), new Point(c.X + 4, c.Y + 2), new Point(c.X, c.Y - 2) }; break;
                    case ArrowButton.DownArrow: tri = new[] { new Point(c.X - 4, c.Y - 2), new Point(c.X + 4, c.Y - 2), new Point(c.X, c.Y + 2) }; break;
                    case ArrowButton.LeftArrow: tri = new[] { new Point(c.X + 2, c.Y - 4), new Point(c.X + 2, c.Y + 4), new Point(c.X - 2, c.Y) }; break;
                    default: tri = new[] { new Point(c.X - 2, c.Y - 4), new Point(c.X - 2, c.Y + 4), new Point(c.X + 2, c.Y) }; break;
                }
                using (var br = new SolidBrush(ForeColor)) e.Graphics.FillPolygon(br, tri);
                if (Direction == LayoutDirection.Vertical) { text.Y += b.Height; text.Height -= b.Height; }
                else { text.X += b.Width; text.Width -= b.Width; }
            }
            using (var sf = new StringFormat { Alignment = TextAlignment, LineAlignment = StringAlignment.Center })
            using (var br = new SolidBrush(ForeColor))
            {
                if (Direction == LayoutDirection.Vertical) sf.FormatFlags |= StringFormatFlags.DirectionVertical;
                e.Graphics.DrawString(Text, Font, br, text, sf);
            }
        }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button == MouseButtons.Left && m_Arrow != ArrowButton.None && ButtonRect.Contains(e.Location))
                ButtonClick?.Invoke(this, EventArgs.Empty);
        }
    }
}
