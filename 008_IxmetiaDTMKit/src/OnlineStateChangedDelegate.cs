/*
 * Callback that receives a single bool for the new online state.
 */
namespace Ixmetia.DTMKit
{
    public delegate void OnlineStateChangedDelegate(bool isOnline);
}
