/*
 * Delegate type that passes a single ParameterControl to a handler and returns nothing.
 */
using System.Drawing.Imaging;
using System.Windows.Forms;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine.Channel;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.Controls.Parameter
{
    public delegate void AcceptChangedParamDelegate(ParameterControl pctrl);
}
