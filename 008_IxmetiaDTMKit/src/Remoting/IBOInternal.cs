
/*
 * Lets kit code raise events for progress (percent, text and an on flag), errors, device transfer
 * start and finish keyed by request id, and reset executed and finished.
 */
namespace Ixmetia.DTMKit.Remoting
{
    public interface IBOInternal
    {
        void RaiseProgressChangedEvent(int progressPercent, string progressText, bool progressOn);

        void RaiseErrorOccurredEvent(string errorMessage);

        void RaiseDeviceTransferFinishedEvent(string requestUuid);

        void RaiseResetExecutedEvent();

        void RaiseResetFinishedEvent();

        void RaiseDeviceTransferStartedEvent(string requestUuid, string ioCommand);
    }
}
