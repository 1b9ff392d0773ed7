/*
 * Defines the kernel contract through which components reach shared services. These are DTM state,
 * logging, FDT communication, progress display, the XML manager, DTM events and functions,
 * dialogs, user rights and device identity. Three delegates give the signatures for state change,
 * progress and set-communication callbacks.
 */
using System;
using System.Drawing;
using Jigfdt.Fdt100;
using DRASATOR.IDTMLib.ProgressBar;
using log4net;
using Ixmetia.DTMKit.Configuration;
using Ixmetia.DTMKit.Controls.BasicControls;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.XML;
using Ixmetia.IDTMKit.DtmFunctions;
using Ixmetia.IDTMKitRemote;

namespace Ixmetia.DTMKit.Engine
{
    public delegate void DTMStateChangedDelegate(DTMState newState);
    /// <summary>
    /// Its value is an Int16, narrower than the int values ChangeProgress takes.
    /// </summary>
    public delegate void ProgressChangedDelegate(Int16 currentValue, bool showProgressBar);
    /// <summary>
    /// Returns bool, so invoking a multicast OnSetCommunicationEvent yields only the last handler's
    /// result.
    /// </summary>
    public delegate bool OnSetCommunicationDelegate();

    public interface IKernel
    {

        DTMState State { get; }

        /* Service Interfaces */

        ILogging Logging { get; }

        /// <summary>
        /// Fully qualified because Ixmetia.DTMKit.FDT, which is also imported, has its own
        /// AccessRights type.
        /// </summary>
        Ixmetia.IDTMKitRemote.AccessRights InitialUserAccessRights { get; }
        /// <summary>
        /// Returns the remote AccessRights type, as InitialUserAccessRights does, not the FDT one.
        /// </summary>
        Ixmetia.IDTMKitRemote.AccessRights GetCurrentDongleUserRights();

        #region events

        event DTMStateChangedDelegate DTMStateChanged;
        event OnSetCommunicationDelegate OnSetCommunicationEvent;
        event EventHandler<UserRightsChangedEventArgs> UserRightsChanged;

        #endregion events


        IFdtCommunication IFdtCommunication { get; }
        IProgressBar ProgressBar { get; }
        int LanguageId { get; }
        
        XML.Manager XMLManager { get; }

        string SysTag { get;}

        string Tag { get; }
        IDtmEvents IDtmEvents { get; }

        /// <summary>
        /// The only member of this interface with a setter.
        /// </summary>
        bool CanFunctionExecute { get; set; }

        IDtmFunctions2 DtmFunctions { get; }

        #region Error Handling & Remoting functions

        void OnError(string msg);
        void OnError(string msg, Exception ex);

        #endregion Error Handling & Remoting functions

        #region GUI functions

        void NewState(DTMState newstate);
        void OnPactwareInfoDialog(string text, string title);
        void OnPactwareWarningDialog(string text, string title);
        ResultMessageEnum OnPactwareDialog(string text, string caption, MessageTypesEnum messageType, MessageButtonsEnum messageButtons, MessageDefaultEnum defaultButton);

        void OnPreparedToReleaseCommunication();

        /// <summary>
        /// Takes a maximum and a current value plus a message, so callers pass the scale rather
        /// than a percentage.
        /// </summary>
        void ChangeProgress(int maxValue, int currentValue, string progressMessage);


        #endregion GUI functions

        bool OpenActiveXControlRequest(int functionId);

        #region remote stuff

        string DeviceName { get; }
        bool IsDtmRemoteControlled { get; }

        #endregion remote stuff

        Icon ManufacturerIcon { get; }

        ParameterSettings ParameterSettings { get; }

        int GetDeviceId();
    }
}
