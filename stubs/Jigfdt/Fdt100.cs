// Stands in for the FDT 1.x COM interop interfaces (namespace Jigfdt.Fdt100): only the interfaces and
// members that 004_PWHARTScan, 008_IxmetiaDTMKit and 014_PWDOTCI call or implement.
namespace Jigfdt.Fdt100
{
    /// <summary>DTM entry points called by the frame application.</summary>
    public interface IDtm
    {
        bool Config(string user);
        bool Environment(string systemTag, IFdtContainer container);
        bool InitNew(string deviceType);
        bool PrepareToDelete();
        bool PrepareToRelease();
        bool SetCommunication(IFdtCommunication communication);
        bool PrepareToReleaseCommunication();
        bool ReleaseCommunication();
        bool PrivateDialogEnabled(bool enabled);
        bool SetLanguage(int languageId);
        bool InvokeFunctionRequest(string invokeId, string functionCall);
        string GetFunctions(string operationState);
    }

    public interface IDtmInformation
    {
        string GetInformation();
    }

    public interface IDtmParameter
    {
        string GetParameters(string parameterPath);
        bool SetParameters(string parameterPath, string xmlDocument);
    }

    public interface IDtmActiveXInformation
    {
        string GetActiveXGuid(string functionCall);
        string GetActiveXProgId(string functionCall);
    }

    public interface IDtmChannel
    {
        IFdtChannelCollection GetChannels();
    }

    public interface IFdtChannelCollection
    {
        int Count { get; }
    }

    public interface IFdtChannel
    {
        string GetChannelPath();
    }

    public interface IFdtChannelSubTopology
    {
        bool ScanRequest(string invokeId);
    }

    /// <summary>Events the frame sends to a DTM.</summary>
    public interface IFdtEvents
    {
        void OnLockDataSet(string systemTag, string userName);
        bool OnUnlockDataSet(string systemTag, string userName);
        void OnParameterChanged(string systemTag, string parameterDocument);
        void OnChildParameterChanged(string systemTag);
    }

    /// <summary>The frame's container interface handed to IDtm.Environment.</summary>
    public interface IFdtContainer
    {
        string GetXmlSchemaPath();
        bool SaveRequest(string systemTag);
        bool LockDataSet(string systemTag);
        bool UnlockDataSet(string systemTag);
    }

    /// <summary>Callbacks a DTM sends to the frame.</summary>
    public interface IDtmEvents
    {
        void OnApplicationClosed(string invokeId);
        void OnChannelFunctionChanged(string systemTag, string channelPath);
        void OnDownloadFinished(string invokeId, bool success);
        void OnErrorMessage(string systemTag, string errorMessage);
        void OnFunctionChanged(string systemTag);
        void OnInvokedFunctionFinished(string invokeId, bool success);
        void OnNavigation(string systemTag);
        void OnOnlineStateChanged(string systemTag, bool onlineState);
        void OnParameterChanged(string systemTag, string parameter);
        void OnPreparedToRelease(string systemTag);
        void OnPreparedToReleaseCommunication(string systemTag);
        void OnPrint(string systemTag, string functionCall);
        void OnProgress(string systemTag, string title, short percent, bool show);
        void OnScanResponse(string invokeId, string response);
        void OnUploadFinished(string invokeId, bool success);
    }

    /// <summary>Marker for frames that receive scan events (no member is called).</summary>
    public interface IDtmScanEvents
    {
    }

    public interface IFdtActiveX
    {
        bool OpenActiveXControlRequest(string systemTag, string functionCall);
        bool CloseActiveXControlRequest(string invokeId);
    }

    public interface IFdtDialog
    {
        string UserDialog(string systemTag, string userMessage);
    }

    /// <summary>A DTM's user interface control.</summary>
    public interface IDtmActiveXControl
    {
        bool Init(string invokeId, string functionCall, IDtm dtm);
        bool PrepareToRelease();
    }

    /// <summary>Communication channel of a communication DTM.</summary>
    public interface IFdtCommunication
    {
        bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string fieldbusFrame);
        bool DisconnectRequest(string invokeId, string fieldbusFrame);
        bool TransactionRequest(string invokeId, string fieldbusFrame);
        void Abort(string fieldbusFrame);
        string GetSupportedProtocols();
        bool SequenceBegin(string fieldbusFrame);
        bool SequenceStart(string fieldbusFrame);
        bool SequenceEnd(string fieldbusFrame);
    }

    public interface IFdtCommunicationEvents
    {
        void OnAbort(string communicationReference);
        void OnConnectResponse(string invokeId, string response);
        void OnDisconnectResponse(string invokeId, string response);
        void OnTransactionResponse(string invokeId, string response);
    }
}
