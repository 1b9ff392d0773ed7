/*
 * Enumerates six status bar panels, from ConnectionState (0) to DirectModeActive (5), in
 * declaration order.
 */
using System.Windows.Forms;
using System.Drawing.Imaging;
using System.Data;

namespace Ixmetia.DTMKit.Controls.BasicControls
{
    public enum SBPanel
    {
        ConnectionState,       
        CommunicationInProgress,
        DataSourceState,
        DataSetState, 
        ChangesOnDevice,
        DirectModeActive
    }
}
