namespace Ixmetia.DTMKit.Engine.Channel
{
    /// <summary>
    /// delegate for new driver opened event.
    /// </summary>
    public delegate void DriverOpenedDelegate(IOJobManager driver);
}
