/*
 * Defines what a remote plugin sees of a DTM: an access-rights flag set, event argument classes
 * with their handler delegates, the business object interfaces IBO, IBO2 and IBO3, and the
 * parameter control view. Each event args class takes its values only in its constructor and has
 * private setters, so a handler receives a fixed set of values. IBO raises progress, error and
 * transfer-finished events, and IBO3 adds reset and transfer-started events. A listener that wants
 * both the start and the finish of a transfer therefore subscribes through both interfaces.
 */
using System;
using Ixmetia.IDTMKit;
using Ixmetia.IDTMKitRemote.Events;

namespace Ixmetia.IDTMKitRemote
{
    /// <summary>
    /// User access level of a DTM; the No* flags deny data or device read/write.
    /// </summary>
    [Flags]
    public enum AccessRights
    {
        None = 0,
        /// <summary>
        /// As flags the denials combine: NoDataRW | NoDeviceRW is 3, and None (0) denies nothing.
        /// </summary>
        NoDataRW = 1,
        NoDeviceRW = 2
    }
}

namespace Ixmetia.IDTMKitRemote.Events
{
    /// <summary>
    /// [Serializable] lets these args go through binary serialization.
    /// </summary>
    [Serializable]
    public class ProgressChangedEventArgs : EventArgs
    {
        public int ProgressPercent { get; private set; }
        public string ProgressText { get; private set; }
        public bool ProgressOn { get; private set; }

        public ProgressChangedEventArgs(int progressPercent, string progressText, bool progressOn)
        {
            ProgressPercent = progressPercent;
            ProgressText = progressText;
            ProgressOn = progressOn;
        }
    }

    [Serializable]
    public class ErrorOccurredEventArgs : EventArgs
    {
        public string ErrorMessage { get; private set; }

        public ErrorOccurredEventArgs(string errorMessage)
        {
            ErrorMessage = errorMessage;
        }
    }

    [Serializable]
    public class DeviceTransferFinishedEventArgs : EventArgs
    {
        public string RequestUuid { get; private set; }

        public DeviceTransferFinishedEventArgs(string requestUuid)
        {
            RequestUuid = requestUuid;
        }
    }

    [Serializable]
    public class DeviceTransferStartedEventArgs : EventArgs
    {
        /// <summary>
        /// A listener can pair this start with a DeviceTransferFinishedEventArgs by comparing their
        /// RequestUuid values.
        /// </summary>
        public string RequestUuid { get; private set; }
        public string IoCommand { get; private set; }

        public DeviceTransferStartedEventArgs(string requestUuid, string ioCommand)
        {
            RequestUuid = requestUuid;
            IoCommand = ioCommand;
        }
    }

    /// <summary>
    /// Handlers receive only the args and no sender, so the call alone does not tell which IBO
    /// raised it.
    /// </summary>
    public delegate void ProgressChangedEventHandler(ProgressChangedEventArgs e);
    public delegate void ErrorOccurredEventHandler(ErrorOccurredEventArgs e);
    public delegate void DeviceTransferFinishedEventHandler(DeviceTransferFinishedEventArgs e);
    public delegate void DeviceTransferStartedEventHandler(DeviceTransferStartedEventArgs e);
    /// <summary>
    /// Reset events carry no data at all.
    /// </summary>
    public delegate void ResetExecutedEventHandler();
    public delegate void ResetFinishedEventHandler();
}

namespace Ixmetia.IDTMKitRemote.Kernel
{
    /// <summary>
    /// The DTM business object as remote plugins see it.
    /// </summary>
    public interface IBO
    {
        void SetUserLanguage(string language);
        int UserLanguage { get; }
        bool IsOnline();
        IParameters Parameters { get; }
        IOnlineManager OnlineManager { get; }
        string[] AvailableUserLanguages { get; }
        int[] EnabledDeviceIndexes { get; }

        event ProgressChangedEventHandler ProgressChanged;
        event ErrorOccurredEventHandler ErrorOccurred;
        event DeviceTransferFinishedEventHandler DeviceTransferFinished;
    }

    /// <summary>
    /// IBO2 and IBO3 do not extend IBO, so a caller tests for each one separately, for example with
    /// a cast.
    /// </summary>
    public interface IBO2
    {
        string DtmVersion { get; }
        string GetInstallpath();
        bool IsDtmRemoteControlled { get; set; }
    }

    public interface IBO3
    {
        event ResetExecutedEventHandler ResetExecuted;
        event ResetFinishedEventHandler ResetFinished;
        event DeviceTransferStartedEventHandler DeviceTransferStarted;
    }
}

namespace Ixmetia.IDTMKitRemote.FactoryManager.ParameterControl
{
    /// <summary>
    /// A parameter control as seen by remote control factories.
    /// </summary>
    public interface IParameterControl
    {
        bool Valid { get; }
        bool Modified { get; }
        int InternalId { get; }
        int DeviceIndex { get; }
    }
}
