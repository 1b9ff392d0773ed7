namespace Ixmetia.DTMKit.FDT
{
    /// <summary>
    /// FDT_DTM_Base: InterfaceIDE_DTM_Communication
    /// </summary>
    public enum CommunicationError
    {
        /// <summary>
        /// This error is set to "abort" if the client notifies the TA_Server of the 
        /// TA_END_ReadRequest, TA_END_WriteRequest, TA_END_AcyclicDataExchangeRequest 
        /// or the TA_END_AcyclicDataExchangeRequest of the DTM with the information, that he has 
        /// no more resources to process the asynchronous communication request. 
        /// The DeviceRx respectively DeviceTx network buffer is invalid.
        /// </summary>
        abort = 0,

        /// <summary>
        /// Communication reference is valid, but the system is busy evaluating a previous 
        /// communication service.Try again later.
        /// </summary>
        busy = 1,

        /// <summary>
        /// Communication reference is not valid. This issue occurs if the DTM tries to access 
        /// the TA_DeviceService with the communication reference obtained during the TA_BeginRequest 
        /// and the request has been cancelled already e.g. because the DTM has been deleted meanwhile.
        /// </summary>   
        invalidCommunicationReference = 2,

        /// <summary>
        /// No communication connection between device and host. Check required.
        /// </summary>
        noConnection = 3,

        /// <summary>
        /// The value maxParallelServices indicates the number of communication request, which can be 
        /// processed in parallel. This error is expected by the DTM if the TA_Client service TA_BeginRequest 
        /// has been called in a situation where the maximum number of services have been processed already. 
        /// The DTM should retry the call later.
        /// </summary> 
        noParallelServices = 4,

        /// <summary>
        /// Communication reference is only valid after TA_BeginRequest. This error is set by the TA_Server.
        /// </summary>
        noPendingRequest = 5,

        /// <summary>
        /// An error happened during service execution, that is not mapped on a defined error.
        /// </summary>
        unknownError = 6,

        /// <summary>
        /// Timeout occurred: . Currently not in use.
        /// </summary>
        timeout = 7,

        /// <summary>
        /// Error value for DTM – DTM communication. This error is not used for DTM - communication 
        /// devices.
        /// </summary>
        dtmSpecific = 8,

        /// <summary>
        /// This service is not supported by the device.
        /// </summary>     
        notSupportedFeature = 9


    };

}
