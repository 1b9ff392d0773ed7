using System;

namespace Ixmetia.DTMKit.Engine.Channel
{
    /// <summary>A driver's manager of I/O jobs (DriverOpenedDelegate).</summary>
    public class IOJobManager
    {
    }

    /// <summary>The number of a channel's children changed.</summary>
    public class NumberOfChildsChangedEventArgs : EventArgs
    {
    }
}
