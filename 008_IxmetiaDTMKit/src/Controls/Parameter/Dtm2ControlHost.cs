/*
 * Declares a delegate that receives one integer, the id of the last selected device container,
 * returns nothing, and is meant for handlers that redraw a tree view.
 */
using System.Windows.Forms;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.COMInterfaces;
using Ixmetia.DTMKit.COMUtil;
using Ixmetia.DTMKit.Controls.BasicControls;
using Ixmetia.DTMKit.Controls.Parameter;
using Ixmetia.DTMKit.Drivers.RS232;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Localisation;
using Ixmetia.DTMKit.Trace;
using Ixmetia.DTMKit.ErrorHandling;

namespace Ixmetia.DTMKit.Controls.Parameter
{
    public delegate void RedrawTreeViewDelegate(int lastSelectedDeviceContainerId);
}
