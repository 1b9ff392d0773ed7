using System;

namespace Ixmetia.DTMKit.Drivers.RS232
{
    /// <summary>Base of the serial (RS232) drivers.</summary>
    public class CommBase
    {
    }

    /// <summary>A serial request got no answer.</summary>
    public class Rs232ReceivedNothingEventArgs : EventArgs
    {
    }
}
