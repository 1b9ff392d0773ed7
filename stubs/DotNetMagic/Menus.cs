// Stands in for the DotNetMagic popup menu (namespace Crownwood.DotNetMagic.Menus), built on a WinForms
// ContextMenuStrip. Only the members that 004_PWHARTScan uses.
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Menus
{
    public class MenuCommand
    {
        public MenuCommand(string text, EventHandler clickHandler)
        {
            Text = text;
            Enabled = true;
            ImageIndex = -1;
            if (clickHandler != null) Click += clickHandler;
        }

        public string Text { get; set; }
        public object Tag { get; set; }
        public bool Enabled { get; set; }
        public bool Checked { get; set; }
        public ImageList ImageList { get; set; }
        public int ImageIndex { get; set; }

        public event EventHandler Click;

        public void PerformClick() { Click?.Invoke(this, EventArgs.Empty); }
    }

    public class MenuCommandCollection : Collection<MenuCommand> { }

    public class PopupMenu
    {
        private readonly MenuCommandCollection m_Commands = new MenuCommandCollection();

        public MenuCommandCollection MenuCommands { get { return m_Commands; } }
        public bool ShowInfrequent { get; set; }

        /// <summary>
        /// Shows the menu at a screen point and waits until it closes. Returns the chosen command
        /// (after its Click ran) or null when the menu was dismissed.
        /// </summary>
        public MenuCommand TrackPopup(Point screenPos)
        {
            MenuCommand chosen = null;
            bool closed = false;
            using (var strip = new ContextMenuStrip())
            {
                foreach (MenuCommand mc in m_Commands)
                {
                    MenuCommand cmd = mc;
                    if (cmd.Text == "-") { strip.Items.Add(new ToolStripSeparator()); continue; }
                    var item = new ToolStripMenuItem(cmd.Text) { Enabled = cmd.Enabled, Checked = cmd.Checked };
                    if (cmd.ImageList != null && cmd.ImageIndex >= 0 && cmd.ImageIndex < cmd.ImageList.Images.Count)
                        item.Image = cmd.ImageList.Images[cmd.ImageIndex];
                    item.Click += delegate { chosen = cmd; };
                    strip.Items.Add(item);
                }
                strip.Closed += delegate { closed = true; };
                strip.Show(screenPos);
                while (!closed && strip.Visible) { Application.DoEvents(); System.Threading.Thread.Sleep(5); }
                Application.DoEvents();
            }
            if (chosen != null) chosen.PerformClick();
            return chosen;
        }
    }
}
