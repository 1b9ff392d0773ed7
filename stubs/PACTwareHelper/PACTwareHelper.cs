// Stand-in for the PACTwareHelper ActiveX library and its Windows Forms wrapper (AxPACTwareHelper):
// the control container that hosts a DTM's view control, and the picture helper that saves a
// DTM's picture as an icon file. Only the members the device object PWDO_PWIDL calls.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace AxPACTwareHelper
{
    /// <summary>Hosts one view control, created by its class name (ProgId).</summary>
    public class AxctrlControlContainer : UserControl
    {
        private object m_Control;

        /// <summary>The hosted control object, or null.</summary>
        public object DynControl { get { return m_Control; } }

        /// <summary>Text of the last failure of SetControl.</summary>
        public string LastError { get; private set; } = "";

        /// <summary>Creates the control by class name and hosts it; null when it cannot be created.</summary>
        public object SetControl(string className)
        {
            RemoveControl();
            try
            {
                m_Control = Microsoft.VisualBasic.Interaction.CreateObject(className, "");
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return null;
            }
            Control c = m_Control as Control;
            if (c != null)
            {
                c.Dock = DockStyle.Fill;
                Controls.Add(c);
            }
            return m_Control;
        }

        /// <summary>Takes the size the hosted control asks for.</summary>
        public void UpdateSizeableState()
        {
            Control c = m_Control as Control;
            if (c != null) Size = c.PreferredSize.Width > 0 ? c.PreferredSize : c.Size;
        }

        public void RemoveControl()
        {
            Control c = m_Control as Control;
            if (c != null) { Controls.Remove(c); c.Dispose(); }
            m_Control = null;
        }
    }
}

namespace PACTwareHelper
{
    public interface clsPicture
    {
        /// <summary>Writes the picture to path as an icon file.</summary>
        void SaveOlePicture(string path, object picture);
    }

    public class clsPictureClass : clsPicture
    {
        public void SaveOlePicture(string path, object picture)
        {
            Icon icon = picture as Icon ?? Icon.FromHandle(((Bitmap)picture).GetHicon());
            using (var fs = System.IO.File.Create(path)) icon.Save(fs);
        }
    }
}
