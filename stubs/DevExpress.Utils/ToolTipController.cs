// Stands in for DevExpress.Utils.ToolTipController (a commercial tooltip component): the members
// 008_IxmetiaDTMKit's OurToolTip uses, over the plain WinForms ToolTip.
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public class ToolTipController
    {
        private readonly ToolTip mToolTip = new ToolTip();

        public int AutoPopDelay
        {
            get { return mToolTip.AutoPopDelay; }
            set { mToolTip.AutoPopDelay = value; }
        }

        public string GetToolTip(Control control)
        {
            return mToolTip.GetToolTip(control);
        }

        public void SetToolTip(Control control, string text)
        {
            mToolTip.SetToolTip(control, text);
        }
    }
}
