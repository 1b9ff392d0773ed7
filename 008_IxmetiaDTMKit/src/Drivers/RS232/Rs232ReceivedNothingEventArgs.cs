/*
 * Handler type whose first argument is the serial driver itself, typed as CommBase.
 */
namespace Ixmetia.DTMKit.Drivers.RS232
{
    public delegate void Rs232ReceivedNothingEventHandler(CommBase serialDriver, Rs232ReceivedNothingEventArgs e);
}
