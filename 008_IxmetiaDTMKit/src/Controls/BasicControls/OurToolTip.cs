/*
 * Wraps a DevExpress ToolTipController and records each control that is given a tooltip, so
 * RemoveAll can blank them all later. Dispose only empties that record.
 */
using System.Collections;
using System.Windows.Forms;
using DevExpress.Utils;

namespace Ixmetia.DTMKit.Controls.BasicControls
{
    public class OurToolTip : System.IDisposable
    {
        public OurToolTip()
        {
            toolTip1     = new ToolTipController();
            mDevExpressControls = new ArrayList();
            // The delay is in milliseconds: 120000 keeps a tooltip up for two minutes.
            toolTip1.AutoPopDelay = 120000;
        }

        public string GetToolTip(Control control)
        {
            string result = string.Empty;

            if (toolTip1 != null && control != null)
                result = toolTip1.GetToolTip(control);

            return result;
        }

        public void SetToolTip(Control control, string text)
        {
            if (toolTip1 != null && control != null)
            {
                // A control is added again on every call, so the list can hold duplicates.
                // Blanking one twice in RemoveAll has the same effect as blanking it once.
                mDevExpressControls.Add(control);
                toolTip1.SetToolTip(control, text);
            }
        }

        public void RemoveAll()
        {
            if (toolTip1 != null)
            {
                foreach (Control control in mDevExpressControls)
                {
                    toolTip1.SetToolTip(control, ""); 
                }
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            if (mDevExpressControls != null)
                mDevExpressControls.Clear();
        }

        private DevExpress.Utils.ToolTipController toolTip1;
        private System.Collections.ArrayList mDevExpressControls;

        #endregion
    }
}
