using System;
using System.Windows.Forms;

namespace Ixmetia.DTMKit.Controls
{
    /// <summary>
    /// wegen dem Try-Catch im Code lässt sich die invoke-Funktion nicht mehr optimalisieren. Einsparung von ca 10ms.
    /// </summary>
    public class InvokeBugfix
    {
        /// <summary>
        /// BeginInvoke throws when the control has no handle or is disposed; such errors are
        /// swallowed and the call is dropped. It does not wait for the delegate to run.
        /// </summary>
        public static void Invoke(Control control, Delegate function, object[] parms)
        {
            try
            {
                control.BeginInvoke(function, parms);
            }
            catch
            {
            }
        }

    }
}
