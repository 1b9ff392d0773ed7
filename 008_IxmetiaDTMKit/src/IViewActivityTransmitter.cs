using Ixmetia.DTMKit.Controls;

namespace Ixmetia.DTMKit
{
    /// <summary>
    /// Controls implementing this interface can be (De)Activated
    /// </summary>
    public interface IViewActivityTransmitter
    {
        void Activate();
        void Deactivate();
        bool IsActive { get; }
    }
}
