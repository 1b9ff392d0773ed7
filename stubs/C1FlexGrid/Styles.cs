// Stands in for the ComponentOne FlexGrid cell styles (CellStyle, CellStyleCollection) and the
// StyleInfo text the designers write ("Name{Prop:value;...}" entries separated by tabs). Only the
// style properties the callers set or read; a style leaves unset properties to the Normal style.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;

namespace C1.Win.C1FlexGrid
{
    public class CellStyle
    {
        private readonly CellStyleCollection m_Owner;
        private Font m_Font;
        private Color? m_BackColor, m_ForeColor;
        private TextAlignEnum? m_TextAlign;
        private bool? m_WordWrap;

        internal CellStyle(CellStyleCollection owner, string name) { m_Owner = owner; Name = name; }

        public string Name { get; private set; }

        private CellStyle Base { get { return m_Owner == null || ReferenceEquals(this, m_Owner.Normal) ? null : m_Owner.Normal; } }

        public Font Font
        {
            get { return m_Font ?? Base?.Font ?? System.Windows.Forms.Control.DefaultFont; }
            set { m_Font = value; m_Owner?.Changed(); }
        }
        public Color BackColor
        {
            get { return m_BackColor ?? Base?.BackColor ?? SystemColors.Window; }
            set { m_BackColor = value; m_Owner?.Changed(); }
        }
        public Color ForeColor
        {
            get { return m_ForeColor ?? Base?.ForeColor ?? SystemColors.WindowText; }
            set { m_ForeColor = value; m_Owner?.Changed(); }
        }
        public TextAlignEnum TextAlign
        {
            get { return m_TextAlign ?? Base?.TextAlign ?? TextAlignEnum.LeftCenter; }
            set { m_TextAlign = value; m_Owner?.Changed(); }
        }
        public bool WordWrap
        {
            get { return m_WordWrap ?? Base?.WordWrap ?? false; }
            set { m_WordWrap = value; m_Owner?.Changed(); }
        }

        internal bool HasBackColor { get { return m_BackColor.HasValue; } }
        internal bool HasForeColor { get { return m_ForeColor.HasValue; } }

        /// <summary>A new unnamed style with this style's own settings.</summary>
        internal CellStyle Clone()
        {
            return new CellStyle(m_Owner, "") { m_Font = m_Font, m_BackColor = m_BackColor, m_ForeColor = m_ForeColor, m_TextAlign = m_TextAlign, m_WordWrap = m_WordWrap };
        }

        /// <summary>Applies "Prop:value;Prop:value;" from StyleInfo.</summary>
        internal void Parse(string def)
        {
            foreach (string part in def.Split(';'))
            {
                int p = part.IndexOf(':');
                if (p <= 0) continue;
                string key = part.Substring(0, p).Trim(), val = part.Substring(p + 1).Trim();
                switch (key)
                {
                    case "Font": m_Font = ParseFont(val); break;
                    case "BackColor": m_BackColor = ParseColor(val); break;
                    case "ForeColor": m_ForeColor = ParseColor(val); break;
                    case "TextAlign": TextAlignEnum ta; if (Enum.TryParse(val, out ta)) m_TextAlign = ta; break;
                    case "WordWrap": m_WordWrap = string.Equals(val, "True", StringComparison.OrdinalIgnoreCase); break;
                }
            }
        }

        internal static Color ParseColor(string val)
        {
            string[] rgb = val.Split(',');
            if (rgb.Length >= 3)
            {
                int[] n = new int[rgb.Length];
                for (int i = 0; i < rgb.Length; i++) n[i] = int.Parse(rgb[i].Trim(), CultureInfo.InvariantCulture);
                return rgb.Length == 4 ? Color.FromArgb(n[0], n[1], n[2], n[3]) : Color.FromArgb(n[0], n[1], n[2]);
            }
            return Color.FromName(val);
        }

        /// <summary>"Family, 8.25pt" or "Family, 8.25pt, style=Bold, Italic".</summary>
        internal static Font ParseFont(string val)
        {
            string[] parts = val.Split(',');
            string family = parts[0].Trim();
            float size = 8.25f;
            FontStyle style = FontStyle.Regular;
            bool inStyle = false;
            for (int i = 1; i < parts.Length; i++)
            {
                string s = parts[i].Trim();
                if (s.StartsWith("style=", StringComparison.OrdinalIgnoreCase)) { inStyle = true; s = s.Substring(6); }
                if (inStyle) { FontStyle fs; if (Enum.TryParse(s, true, out fs)) style |= fs; }
                else if (s.EndsWith("pt")) float.TryParse(s.Substring(0, s.Length - 2), NumberStyles.Float, CultureInfo.InvariantCulture, out size);
            }
            return new Font(family, size, style);
        }
    }

    /// <summary>Named styles, looked up without regard to case. Normal, Fixed, Highlight and Focus always exist.</summary>
    public class CellStyleCollection
    {
        private readonly C1FlexGridBase m_Grid;
        private readonly List<CellStyle> m_Styles = new List<CellStyle>();

        internal CellStyleCollection(C1FlexGridBase grid)
        {
            m_Grid = grid;
            Add("Normal");
            Add("Fixed").BackColor = SystemColors.Control;
            Add("Fixed").ForeColor = SystemColors.ControlText;
            CellStyle h = Add("Highlight");
            h.BackColor = SystemColors.Highlight;
            h.ForeColor = SystemColors.HighlightText;
            Add("Focus");
        }

        public CellStyle this[string name]
        {
            get
            {
                foreach (CellStyle s in m_Styles)
                    if (string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)) return s;
                return null;
            }
        }

        public CellStyle Normal { get { return this["Normal"]; } }
        public CellStyle Fixed { get { return this["Fixed"]; } }
        public CellStyle Highlight { get { return this["Highlight"]; } }
        public int Count { get { return m_Styles.Count; } }

        public CellStyle Add(string name)
        {
            CellStyle s = this[name];
            if (s == null) { s = new CellStyle(this, name); m_Styles.Add(s); }
            return s;
        }

        internal void Changed() { m_Grid?.Invalidate(); }

        /// <summary>Reads StyleInfo: "Name{Prop:value;}" entries separated by tabs.</summary>
        internal void Parse(string info)
        {
            foreach (string entry in info.Split('\t'))
            {
                int open = entry.IndexOf('{'), close = entry.LastIndexOf('}');
                if (open <= 0 || close < open) continue;
                Add(entry.Substring(0, open).Trim()).Parse(entry.Substring(open + 1, close - open - 1));
            }
            Changed();
        }

        /// <summary>
        /// Each style is written as only its name, empty braces and a tab, so none of its settings
        /// are kept. The StyleInfo text of ComponentOne's grid lists each style's set properties
        /// inside the braces.
        /// </summary>
        internal string Build()
        {
            var sb = new System.Text.StringBuilder();
            foreach (CellStyle s in m_Styles) sb.Append(s.Name).Append("{}\t");
            return sb.ToString();
        }
    }
}
