using System;
using System.Collections.Generic;

namespace Ixmetia.IDTMKit
{
    /// <summary>
    /// Parameter server access a derived DTM may offer through IBO.Parameters.
    /// </summary>
    public interface IParameters
    {
    }

    /// <summary>
    /// Online functions a derived DTM may offer through IBO.OnlineManager.
    /// </summary>
    public interface IOnlineManager
    {
    }
}

namespace Ixmetia.IDTMKit.DtmFunctions
{
    /// <summary>
    /// An open DTM function (window) as seen from outside the DTM.
    /// </summary>
    public interface IDtmPo
    {
        bool CloseDtmFunction();
        int FunctionId { get; }
        bool PrepareToReleaseExecuted { get; }
    }

    /// <summary>
    /// Access to the DTM's open GUI functions.
    /// </summary>
    public interface IDtmFunctions
    {
        event EventHandler AllGUIFunctionsClosed;
        List<IDtmPo> GetAllOpenDtmFunctions();
        IDtmPo GetDtmFunction(int functionId);
    }

    public interface IDtmFunctions2 : IDtmFunctions
    {
        /// <summary>Asks the frame to close every open GUI function.</summary>
        bool CloseAllGUIRequest();
    }
}

namespace Ixmetia.IDTMKit.Tracing
{
    public delegate void TraceEventHandler(string sysTag, string message);

    /// <summary>
    /// Identification of a DTM instance for tracing.
    /// </summary>
    public interface IDTMTrace
    {
        TraceEventHandler TraceEvent { get; set; }
        string SysTag { get; }
        string DeviceName { get; }
        string Address { get; }
    }
}
