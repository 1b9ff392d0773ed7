/*
 * Provides the abstract base for a DTM kernel that sits between an FDT frame container and a
 * business object (DTMBObase). On construction it fills any missing parts of the
 * KernelConfiguration (information, functions, parameters, channels, persistence, device type),
 * creates the XML manager and progress helper, and then sets up the error and parameter-change
 * loggers. Internal entry points such as Config, Environment, InitNew, SetCommunication,
 * PrepareToReleaseCommunication, ReleaseCommunication and PrepareToRelease move the kernel through
 * DTMState values via NewState. They tell every configured Handler about the change and then call
 * a virtual hook that subclasses override. Container callbacks come from the stored IFdtContainer,
 * cast to IDtmEvents, IFdtActiveX or IFdtDialog as needed, so several of them do nothing while no
 * container is attached. Errors, warnings and dialog texts are logged and then routed to the
 * container, to a local message box, or to the business object's error event.
 */
using System;
using System.Windows.Forms;
using Jigfdt.Fdt100;
using Ixmetia.DTMKit.XML;
using Ixmetia.IDTMKit.Tracing;
using System.Drawing;
using Ixmetia.DTMKit.Util;
using Ixmetia.IDTMKit;
using Ixmetia.Common.Remoting;
using log4net;
using Ixmetia.DTMKit.Trace;
using Ixmetia.IDTMKitRemote.Kernel;
using Ixmetia.IDTMKitRemote;
using Ixmetia.IDTMKit.DtmFunctions;
using Ixmetia.DTMKit.Remoting;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Configuration;
using Ixmetia.Common.Localization;
using System.Globalization;

namespace Ixmetia.DTMKit.Engine
{
    //------------------------------------------------------------------------(KERNEL START)

    /// <summary>
    /// Class for kernel
    /// </summary>
    public abstract class Kernel : RemotingObject, IDTMTrace, IKernel, ILogging
    {
        /// <summary>
        /// Name of the logger behind mErrorLogger; it is public so GetLogger can be asked for the
        /// same logger by name elsewhere.
        /// </summary>
        public static readonly string ErrorLoggerName = "Kernel.Errors";

        #region Membervariablen

        /// <summary>
        /// Cached icon, filled on the first read of ManufacturerIcon from the path the subclass
        /// supplies.
        /// </summary>
        private System.Drawing.Icon mManufacturerIcon = null;

        //Treace
        private const string mParameterChangedLoggerName = "ParameterChangedEvents";
        /// <summary>
        /// Wraps the logger named by mParameterChangedLoggerName; it is created at the end of the
        /// constructor, so it is still null while _Construct and the virtual factories it calls
        /// run.
        /// </summary>
        private Ixmetia.DTMKit.Trace.ParameterChangedEventLogger mParameterChangedLogger;
        /// <summary>
        /// Target of OnWarning, OnError, OnFatal and the ILogging members; it is assigned only
        /// after _Construct has finished.
        /// </summary>
        private KitLogger mErrorLogger;
        
        /// <summary>
        /// Business object this kernel serves; every handler factory receives it, and it is cast to
        /// IBO2 and IBOInternal for remote-control checks and error events.
        /// </summary>
        private DTMBObase mBO;
        /// <summary>
        /// Shared configuration; Buildhandler fills its null parts, and every state broadcast
        /// iterates its Handlers collection.
        /// </summary>
        private KernelConfiguration mConfiguration;

        // Der eigene Status innerhalb des FDT-State-Models.
        private DTMState mState;

        /// <summary>
        /// Created lazily by the TopologyManager property through the OnCreateTopologyManager hook.
        /// </summary>
        private TopologyManager mMyTopologyManager;

        /// <summary>
        /// Native window handle of the container; it is only stored and returned by
        /// ContainerHandle.
        /// </summary>
        private nint mContainerHandle = IntPtr.Zero;

        /// <summary>
        /// Replaced in _Construct by CreateFDTUserInformation, and again in Config by the user
        /// parsed from the container's XML.
        /// </summary>
        private UserInformation mUser = new UserInformation(new Ixmetia.DTMKit.FDT.AccessRights());

        /// <summary>
        /// Culture identifier last passed to SetLanguage; it stays 0 until then.
        /// </summary>
        private int mLanguageId = 0;
        /// <summary>
        /// Assigned by Environment and empty until then; it is passed to every container callback
        /// to identify this DTM instance.
        /// </summary>
        private string mSystemtag = "";
        /// <summary>
        /// Built in _Construct; its error event feeds OnError until PrepareToRelease unsubscribes.
        /// </summary>
        private Ixmetia.DTMKit.XML.Manager mXMLManager;

        /// <summary>
        /// Container interface stored by Environment; it is null before that and again after
        /// PrepareToRelease has released it. IDtmEvents, IDtmScanEvents and the dialog and ActiveX
        /// casts all derive from it.
        /// </summary>
        private IFdtContainer mContainerCallbackFunctions = null;
        /// <summary>
        /// Stored by SetCommunication, then released and cleared by ReleaseCommunication;
        /// ProgressBar also casts it.
        /// </summary>
        private IFdtCommunication mFdtCommunicationFunctions = null;
        /// <summary>
        /// Changing it through CanFunctionExecute tells the container that the functions changed.
        /// </summary>
        private bool mCanFunctionExecute = true;

        /// <summary>
        /// Set by SetPrivateDialogEnabled; when false, HandleErrorLogging and OnPactwareDialog show
        /// nothing locally.
        /// </summary>
        private bool mPrivateDialogEnabled = true;

        /// <summary>
        /// Only stored and returned by RegisterForRemoting; this class does not read it itself.
        /// </summary>
        private bool mRegisterForRemoting = false;
        /// <summary>
        /// Set once PrepareToReleaseCommunication has accepted the request;
        /// OnPreparedToReleaseCommunication notifies the container only while it is true.
        /// </summary>
        private bool mOnPrepareToReleaseCommunication = false;

        /// <summary>
        /// Progress helper owned by this kernel; ChangeProgress drives it.
        /// </summary>
        private Progress mProgress;

        /// <summary>
        /// Callback storage for the IDTMTrace TraceEvent property.
        /// </summary>
        private TraceEventHandler mTraceEvent = null;
        #endregion


        /// <summary>
        /// Called from the base constructor through _Construct, so an override runs before the
        /// derived constructor body and cannot rely on fields that body sets; BO is also still null
        /// at that point.
        /// </summary>
        public abstract UserInformation CreateFDTUserInformation();

        /// <summary>
        /// Order matters: _Construct runs first so the configuration, user and XML manager exist,
        /// and only then are the two loggers created. GetLogger hands this kernel to KitLogger,
        /// which therefore receives a kernel whose constructor has not finished.
        /// </summary>
        protected Kernel(DTMBObase bo, KernelConfiguration _configuration)
        {            
            _Construct(bo, _configuration);

            mErrorLogger = GetLogger(ErrorLoggerName);

            //Treac initialisieren
            KitLogger propertyLogger = GetLogger(mParameterChangedLoggerName);
            mParameterChangedLogger = new ParameterChangedEventLogger(propertyLogger);            
        }

        public ParameterChangedEventLogger ParameterChangedLogger
        {
            get { return mParameterChangedLogger; }
        }

        public KitLogger ErrorLogger
        {
            get { return mErrorLogger; }
        }


        public nint ContainerHandle
        {
            get
            {
                return mContainerHandle;
            }
            set
            {
                mContainerHandle = value;
            }
        }

        /// <summary>
        /// Current user; it reflects the last successful Config call, or the
        /// CreateFDTUserInformation result before any Config.
        /// </summary>
        public UserInformation UserInformation { get { return mUser; } }

        public KernelConfiguration Configuration
        {
            get { return mConfiguration; }
        }

        /// <summary>
        /// True until SetPrivateDialogEnabled(false) is called; HandleErrorLogging and
        /// OnPactwareDialog read it.
        /// </summary>
        public bool PrivateDialogEnabled
        {
            get { return mPrivateDialogEnabled; }
        }

        #region Konstruktor Destruktor

        /// <summary>
        /// mConfiguration is assigned first so that CreateFDTUserInformation and Buildhandler can
        /// reach it. mBO is assigned after CreateFDTUserInformation, so an override of that method
        /// sees BO as null, while Buildhandler runs after mBO is set and can hand it to the
        /// factories.
        /// </summary>
        private void _Construct(DTMBObase bo, KernelConfiguration _configuration)
        {
            mConfiguration = _configuration;
            mUser = CreateFDTUserInformation();    
            // Up is the starting state; Environment moves to NewEnabled only if the state has been
            // changed to NewCreated before Environment runs.
            mState = DTMState.Up;
            mBO = bo;

            mXMLManager = new Ixmetia.DTMKit.XML.Manager();
            // XML manager errors go through OnError, which logs them and may show them to the
            // user; PrepareToRelease removes this subscription.
            mXMLManager.OnErrorReceivedEvent += new Ixmetia.DTMKit.XML.Manager.ErrorReceivedDelegate(XMLManager_OnErrorReceivedEvent);

            mProgress = new Progress(this);

            // Must run after mBO is set, because each factory passes mBO to the handler it
            // creates.
            Buildhandler();
        }
        #endregion

        /// <summary>
        /// Handler aufbauen
        /// </summary>
        private void Buildhandler()
        {
            // Each part is created only when the configuration passed in left it null, so a caller
            // can preset any of them. Information and Functions use private factories, while
            // Parameters and Channels go through overridable ones.
            if (mConfiguration.Information == null)
            {
                mConfiguration.Information = MakeInformation();
            }

            if (mConfiguration.Functions == null)
            {
                mConfiguration.Functions = MakeFunctions();
            }

            if (mConfiguration.Parameters == null)
            {
                mConfiguration.Parameters = MakeParameter();
            }

            if (mConfiguration.Channels == null)
            {
                mConfiguration.Channels = MakeChannels();
            }

            if (mConfiguration.Persistence == null)
            {
                // Uses the BO property, which is the same object as mBO at this point.
                mConfiguration.Persistence = new Persistence(BO);
            }

            if (mConfiguration.DeviceType == null)
            {
                // The device type starts empty here; ConfigDevicetype and OnDeviceTypeLoaded later
                // push it to every handler.
                mConfiguration.DeviceType = new DTMDeviceType();
            }
        }

        public bool RegisterForRemoting
        {
            get { return mRegisterForRemoting; }
            set { mRegisterForRemoting = value; }
        }

        #region Callback

        /// <summary>
        /// PACTware will close.
        /// </summary>
        /// <param name="invokeID">Unique identification of the appliaction.</param>
        public void OnApplicationClosed(string invokeID)
        {
            // Returns at once to the caller; the event is forwarded on a thread-pool thread, and
            // it is dropped if no IDtmEvents container is attached when that thread runs.
            System.Threading.ThreadPool.QueueUserWorkItem(OnApplicationClosedThreadFunction, invokeID);          
        }
        private void OnApplicationClosedThreadFunction(object invokeID)
        {
            // Read once into a local so that the null check and the call use the same reference.
            IDtmEvents events = IDtmEvents;
            if (events != null)
            {
                events.OnApplicationClosed(invokeID as string);
            }
        }

        public void CloseRequestActiveX(string invokeId)
        {
            // Same pattern as OnApplicationClosed: the request is queued, and a container without
            // IFdtActiveX ignores it.
            System.Threading.ThreadPool.QueueUserWorkItem(CloseRequestActiveXThreadFunction, invokeId);
        }
        public void CloseRequestActiveXThreadFunction(object invokeId)
        {
            IFdtActiveX container = IFdtContainer as IFdtActiveX;
            if (container != null)
            {
                container.CloseActiveXControlRequest(invokeId as string);
            }
        }

        /// <summary>
        /// Builds the function-call XML for functionId and asks an ActiveX-capable container to
        /// open the control for this Systemtag. It returns false when no container is attached or
        /// the container lacks IFdtActiveX, and otherwise returns the container's answer.
        /// </summary>
        public bool OpenActiveXControlRequest(int functionId)
        {
            XMLFunctionCall callingXmlDoc = new XMLFunctionCall(XMLManager);
            
            IFdtActiveX container = IFdtContainer as IFdtActiveX;
            if (container == null || callingXmlDoc == null)
            {
                return false;
            }

            return container.OpenActiveXControlRequest(mSystemtag, callingXmlDoc.ToXML(functionId));
        }

        #endregion

        #region Überschreibbare Funktionen

        /// <summary>
        /// Starts localization, pushes DeviceType to every handler and then calls the
        /// OnConfigDevicetype hook, whose result becomes the return value; the handlers'
        /// OnSetDevice results are not checked.
        /// </summary>
        internal bool ConfigDevicetype()
        {
            //Lokalisierung starten
            InitLocalization();     

            //Device type im Kernel und alle Handlern zuweisen
            foreach (Handler h in mConfiguration.Handlers)
            {
                h.OnSetDevice(this.DeviceType);
            }
            
            //Discriptionsdateien lesen
            if (!OnConfigDevicetype(DeviceType))
            {
                return false;
            }

            return true;            
        }

        private void InitLocalization()
        {          
            Ixmetia.Common.Localization.Manager.Init(GetLocalizationPath());
        }

        protected abstract string GetLocalizationPath();
       

        /// <summary>
        /// InitNew calls this before ConfigDevicetype, so on that path handlers receive
        /// OnDeviceTypeLoaded before OnSetDevice.
        /// </summary>
        internal void OnDeviceTypeLoaded()
        {
            foreach (Handler h in mConfiguration.Handlers)
            {
                h.OnDeviceTypeLoaded(this.DeviceType);
            }
        }
        /// <summary>
        /// Im Rahmen dieser Funktion wird die Konfigurationsdatei <c>DD-Desc.xml</c>
        /// gelesen und ausgewertet.      
        /// </summary>
        /// <returns>Liefert wahr wenn die Initialisierung erfolgreich war.</returns>
        public virtual bool OnConfigDevicetype(DTMDeviceType _devtyp)
        {
            // The default accepts any device type. Environment and ConfigDevicetype both call this
            // hook, so an override can run more than once for the same instance.
            return true;
        }
        #endregion

        #region propertys

        public DTMBObase BO
        {
            get
            {
                return mBO;
            }
        }

        #endregion

        /// <summary>
        /// A failure reported by the XML manager lands here. When no IDtmEvents container is
        /// attached and private dialogs are enabled, OnError shows a modal message box that blocks
        /// the calling thread until the user closes it.
        /// </summary>
        private void XMLManager_OnErrorReceivedEvent(string errorMessage)
        {            
            OnError(errorMessage);
        }

        #region ERROR HANDLING

        /// <summary>
        /// Warnings are only logged; unlike OnError, they are neither shown nor raised as an event.
        /// </summary>
        public void OnWarning(string msg)
        {
            try
            {
                mErrorLogger.Warn(msg);
            }
            catch (Exception ex)
            {
                mErrorLogger.Error("Kernel.OnWarning failed", ex);
            }
        }

        /// <summary>
        /// This overload adds no prefix. The message is routed through HandleErrorLogging before it
        /// is written to the error log.
        /// </summary>
        public void OnError(string msg)
        {
            try
            {
                HandleErrorLogging(msg);
                mErrorLogger.Error(msg);
            }
            catch (Exception ex)
            {
                mErrorLogger.Error("Kernel.OnError failed", ex);
            }
        }

        /// <summary>
        /// IKernel exposes the kernel itself as its ILogging implementation.
        /// </summary>
        ILogging IKernel.Logging
        {           
            get { return this; }
        }

        /// <summary>
        /// The "ERROR: " prefix is added before HandleErrorLogging, so the container, the dialog
        /// and the event see it, but the exception text is appended only for the log. For example,
        /// msg "X" with exception message "Y" logs "ERROR: XY:" followed by the stack trace.
        /// </summary>
        public void OnError(string msg, Exception ex)
        {         
            try
            {
                msg = "ERROR: " + msg;
                HandleErrorLogging(msg);

                if (ex != null)
                {
                    msg += ex.Message + ":" + ex.StackTrace;
                }

                mErrorLogger.Error(msg);
            }
            catch (Exception e)
            {
                mErrorLogger.Error("Kernel.OnError failed", e);
            }
        }

        /// <summary>
        /// Same routing as OnError(string), with a "FATAL: " prefix and logged at fatal level.
        /// </summary>
        public void OnFatal(string msg)
        {
            try
            {
                msg = "FATAL: " + msg;
                HandleErrorLogging(msg);
                mErrorLogger.Fatal(msg);
            }
            catch (Exception ex)
            {
                mErrorLogger.Error("Kernel.OnFatal() failed", ex);
            }
        }

        /// <summary>
        /// The exception text is appended after the user-facing part has been routed, and the
        /// exception object is also passed to the logger.
        /// </summary>
        public void OnFatal(string msg, Exception ex)
        {
            try
            {
                msg = "FATAL: " + msg;
                HandleErrorLogging(msg);

                if (ex != null)
                {
                    msg += ex.Message + ":" + ex.StackTrace;
                }

                mErrorLogger.Fatal(msg, ex);
            }
            catch (Exception e)
            {
                mErrorLogger.Error("Kernel.OnFatal() failed", e);
            }
        }
        /// <summary>
        /// When the DTM is not remote controlled, the message goes to IDtmEvents.OnErrorMessage if
        /// such a container is attached, or else to a modal message box if private dialogs are
        /// enabled. In every case the business object then raises its error event. The casts to
        /// IBO2 and IBOInternal throw InvalidCastException if BO does not implement them.
        /// </summary>
        private void HandleErrorLogging(string msg)
        {
            // Handle error message
            if (!((IBO2)BO).IsDtmRemoteControlled)
            {
                if (IDtmEvents != null)
                {
                    IDtmEvents.OnErrorMessage(Systemtag, msg);
                }
                else if (PrivateDialogEnabled)
                {
                    System.Windows.Forms.MessageBox.Show(msg);
                }
            }

             // Raise error occurred event
            ((IBOInternal)BO).RaiseErrorOccurredEvent(msg);
        }

        #endregion

        public void OnPactwareInfoDialog(string text, string title)
        {
            // Information dialog with a single OK button; its result is discarded.
            OnPactwareDialog(text, title, MessageTypesEnum.messageInformation, MessageButtonsEnum.buttonsOk, MessageDefaultEnum.buttonOk);
        }

        public void OnPactwareWarningDialog(string text, string title)
        {
            OnPactwareDialog(text, title, MessageTypesEnum.messageExclamation, MessageButtonsEnum.buttonsOk, MessageDefaultEnum.buttonOk);
        }

        /// <summary>
        /// When not remote controlled and private dialogs are enabled, it builds a user message and
        /// asks the container through IFdtDialog. Otherwise it raises the error event with the text
        /// and returns defaultButton converted numerically to ResultMessageEnum.
        /// </summary>
        public ResultMessageEnum OnPactwareDialog(string text, string caption, MessageTypesEnum messageType, MessageButtonsEnum messageButtons, MessageDefaultEnum defaultButton)
        {
            // Every dialog text is logged at info level first, whichever path is taken.
            mErrorLogger.Info("PactwareDialog message: " + text);
            if (!((IBO2)BO).IsDtmRemoteControlled && mPrivateDialogEnabled)
            {
                XMLUserMessage um = new XMLUserMessage(XMLManager);

                um.Title = caption;
                // Each '\n'-separated part becomes one TextLines entry, so "a\nb" gives "a" and
                // "b"; an empty text is sent as a single line holding one space.
                if (text.Length > 0)
                {
                    foreach (string line in text.Split('\n'))
                    {
                        um.TextLines.Add(line);
                    }
                }
                else
                {
                    um.TextLines.Add(" ");
                }

                um.MessageType = messageType;
                um.MessageButtons = messageButtons;
                um.MessageDefault = defaultButton;

                // If the container has no IFdtDialog, UserDialog returns the message unchanged, so
                // ResultMessage is whatever the message held before any answer.
                return UserDialog(um).ResultMessage;
            }
            else
            {
                ((IBOInternal)BO).RaiseErrorOccurredEvent(text);
                return (ResultMessageEnum)defaultButton;
            }
        }
        private XMLUserMessage UserDialog(XMLUserMessage userMessage)
        {
            IFdtDialog di = IFdtContainer as IFdtDialog;
            if (di != null)
            {
                // The container answers with an XML document, and Load reads that answer back into
                // the same message object.
                string doc = di.UserDialog(Systemtag, userMessage.XML);
                userMessage.Load(doc);
            }

            return userMessage;
        }

        #region Statetransition...

        /// <summary>
        /// Liefert den gegenwaertigen Status
        /// </summary>
        public DTMState State
        {
            get
            {
                return mState;
            }
        }

        /// <summary>
        /// Public entry to NewState for callers outside the kernel's own transition methods.
        /// </summary>
        public void SetDTMStateExternal(DTMState newState)
        {
            NewState(newState);
        }

        /// <summary>
        /// The field is set first, then the protected hook runs, then the public event fires, so
        /// subclass overrides run before outside subscribers and both see the new State. No
        /// transition is checked, so any state may follow any other.
        /// </summary>
        public void NewState(DTMState newstate)
        {
            // Neuen Status übernehmen
            mState = newstate;
            OnStateChanged(State);
            OnDTMStateChanged(State);
        }

        protected virtual void OnStateChanged(DTMState newstate)
        {

        }

        private void OnDTMStateChanged(DTMState newstate)
        {
            if (DTMStateChanged != null)
            {
                DTMStateChanged(newstate);
            }
        }

        /// <summary>
        /// Raised after every NewState, including the ones made by Config, Environment, InitNew and
        /// the communication methods.
        /// </summary>
        public event DTMStateChangedDelegate DTMStateChanged;

        #endregion

        #region Configfunktionen allgemein
        /// <summary>
        /// Init the kernel befor the container use it.
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        protected internal bool Config(string user)
        {
            // The state becomes Configured before the user XML is parsed, so the transition holds
            // even if parsing fails. Parse errors are logged and swallowed, leaving mUser
            // unchanged and UserRightsChanged not raised. The data set state is then reset to
            // Default and OnConfig's result is returned.
            NewState(DTMState.Configured);

            // Get user information
            try
            {
                // Frame 194 (Config FDT) | Part 32 (FDT), Table 1202 – Interface IFdtDTMReceiver
                XMLUserInformation fdtuserinfo = new XMLUserInformation(XMLManager, this);
                fdtuserinfo.Load(user);
                mUser = fdtuserinfo.User;
                // set user rights
                OnUserRightsChanged(mUser.Rights.GetAccessLevel());
            }
            catch (Exception e)
            {
                { KitLogger.GetErrorLogger().Error("Error during DTM configuration!",  e); }
            }
            BO.Kernel.Configuration.Parameters.DataSetState = DataSetState.Default;

            return OnConfig(user);
        }

        /// <summary>
        /// Config passes the access level of the newly parsed user; a subclass can override this to
        /// react without subscribing to the event.
        /// </summary>
        protected virtual void OnUserRightsChanged(Ixmetia.IDTMKitRemote.AccessRights userRights)
        {
            if (UserRightsChanged != null)
            {
                UserRightsChanged(this, new UserRightsChangedEventArgs(userRights));
            }
        }

        public event EventHandler<UserRightsChangedEventArgs> UserRightsChanged;


        #endregion

        #region stateabhängiger funktionen

        /// <summary>
        /// The systemtag and container are stored first, so the OnConfigDevicetype hook, the state
        /// change and OnEnvironment can all call back into the container. The state becomes
        /// NewEnabled if it was NewCreated and Running otherwise. The XML schema path is fetched
        /// only after OnEnvironment, so that hook runs with the previous path, and a failure to
        /// fetch it is only logged.
        /// </summary>
        internal bool Environment(string systemtag, IFdtContainer cont)
        {
            mSystemtag = systemtag;
            mContainerCallbackFunctions = cont;

            // Its result is ignored here; ConfigDevicetype is where a false result stops
            // initialisation.
            OnConfigDevicetype(DeviceType);

            // DTM-EXE in ProcessSpace.
            if (State == DTMState.NewCreated)
            {
                NewState(DTMState.NewEnabled);
            }
            else
            {
                NewState(DTMState.Running);
            }

            // Finally call the virtual function.
            bool rs = OnEnvironment();

            try
            {
                // Frame 194 (Config FDT) | Part 32 (FDT) , Table 1105 – Interface IFdtContainer
                mXMLManager.FDTSchemaPath = cont.GetXmlSchemaPath();            
            }
            catch (Exception ex)
            {
                KitLogger.GetErrorLogger().Error(string.Empty, ex);
            }
            // The schema path step does not affect this result.
            return rs;
        }

        /// <summary>
        /// Moves to Running, tells the handlers the device type is loaded and runs
        /// ConfigDevicetype, whose result is ignored; OnInitNew's result is what gets returned.
        /// </summary>
        internal bool InitNew(string doc)
        {
            NewState(DTMState.Running);
            OnDeviceTypeLoaded();
            ConfigDevicetype();
            return OnInitNew(DeviceType);
        }

        /// <summary>
        /// Called if DTM is deleted
        /// </summary>
        /// <returns></returns>
        internal bool PrepareToDelete()
        {
            // Only delegates to the overridable hook; no state change happens on delete.
            return this.OnPrepareToDelete();
        }

        /// <summary>
        /// Handlers go first, then OnPrepareToRelease, which by default asks every channel, and the
        /// container is told only if that returned true. The container reference is released and
        /// cleared whatever the result, so afterwards IFdtContainer, IDtmEvents and every container
        /// callback yield null.
        /// </summary>
        internal bool PrepareToRelease()
        {
            // Tell the parameters to free their resources.
            foreach (Handler h in mConfiguration.Handlers)
            {
                // Handler results are not collected here.
                h.OnPrepareToRelease();
            }

            // Finally call the virtual function.
            bool rs = OnPrepareToRelease();

            // Tell the container.
            try
            {
                if (rs)
                {
                    IDtmEvents.OnPreparedToRelease(Systemtag);
                }
            }
            catch (Exception e)
            {
                { KitLogger.GetErrorLogger().Error("Error during PrepareToRelease of DTM!", e); }
            }

            // Any ReleaseComObject failure is swallowed, for example an ArgumentNullException when
            // no container was stored or an ArgumentException for a non-COM object.
            try
            {
                // Wir wollen nicht abgeraeumt sein.

                System.Runtime.InteropServices.Marshal.ReleaseComObject(mContainerCallbackFunctions);
            }
            catch (Exception)
            {
            }
            // Cleared so that later casts yield null. The following unsubscribe uses a new
            // delegate instance and still works, because delegate removal matches on target and
            // method.
            mContainerCallbackFunctions = null;

            // Abonnement XMLManager.OnErrorReceivedEvent aufheben
            mXMLManager.OnErrorReceivedEvent -= new Ixmetia.DTMKit.XML.Manager.ErrorReceivedDelegate(XMLManager_OnErrorReceivedEvent);

            return rs;
        }

        /// <summary>
        /// The state becomes CommunicationSet and the interface is stored before any hook runs, so
        /// hooks and handlers can already use IFdtCommunication. If the before-hook returns false,
        /// false is returned but the state and the stored interface remain. Otherwise every handler
        /// gets OnIFdtCommunicationChanged(true), with results ignored, and the after-hook runs.
        /// </summary>
        internal bool SetCommunication(IFdtCommunication com)
        {
            NewState(DTMState.CommunicationSet);
            mFdtCommunicationFunctions = com;

            if (!OnSetCommunicationBeforeStateOnline())
            {
                return false;
            }
         
            // To the Parameters.
            foreach (Handler h in Configuration.Handlers)
            {
                h.OnIFdtCommunicationChanged(true);
            }

            OnSetCommunicationAfterStateOnline();
            return true;
        }

        /// <summary>
        /// Subscribers can veto SetCommunication by returning false.
        /// </summary>
        public event OnSetCommunicationDelegate OnSetCommunicationEvent;

        /// <summary>
        /// Calls each subscriber in order until one returns false, and the result is the last value
        /// returned. A subscriber that throws is logged through OnError and skipped, keeping the
        /// previous result: true, throw, true gives true, while true, false, true stops at the
        /// second and gives false. With no subscribers, or if the invocation list cannot be read,
        /// the result is true.
        /// </summary>
        protected virtual bool OnSetCommunicationBeforeStateOnline()
        {
            if (OnSetCommunicationEvent != null)
            {

                bool result = true;

                Delegate[] invokeListTemp = null;
                try
                {
                    invokeListTemp = OnSetCommunicationEvent.GetInvocationList();
                }
                catch (MemberAccessException ex)
                {
                    OnError("Error during get invocation list of 'OnSetCommunicationEvent'", ex);
                }

                if( invokeListTemp != null )
                {
                    foreach (OnSetCommunicationDelegate xoi in invokeListTemp)
                    {
                        try
                        {
                            result = xoi();
                            if (!result)
                            {
                                break;
                            }
                        }
                        catch (Exception ex)
                        {
                            OnError("Error on invoke the delegate of 'OnSetCommunicationEvent'", ex);
                        }
                    }

                }
                return result;
            }

            return true;
        }

        /// <summary>
        /// Overridden by Kernel
        /// </summary>
        /// <returns></returns>
        protected virtual bool OnSetCommunicationAfterStateOnline()
        {
            // Functions.Changed is called once handlers know communication exists;
            // ReleaseCommunication and SetLanguage make the same call.
            this.Configuration.Functions.Changed();
            return true;
        }

        /// <summary>
        /// OnBeforePrepareToReleaseCommunication runs first and its result is ignored. In Online
        /// the state becomes GoingOffline, the flag is set, and the result of
        /// OnPrepareToReleaseCommunication is returned, with the flag cleared on false; container
        /// notification in this branch is left to OnPreparedToReleaseCommunication, which this
        /// method does not call. In CommunicationSet, GoingOnline or GoingOffline, handlers are
        /// told communication is going away and the container is notified at once. Any other state
        /// returns false.
        /// </summary>
        internal bool PrepareToReleaseCommunication()
        {
            
            OnBeforePrepareToReleaseCommunication();

            // Gehandelt wird hier nur wenn wir in einem Ableitungszustand sind.
            switch (State)
            {
                case DTMState.Online:
                    // Status auf GoingOffline setzen
                    NewState(DTMState.GoingOffline);
                    mOnPrepareToReleaseCommunication = true;
                    if (!OnPrepareToReleaseCommunication())
                    {
                        mOnPrepareToReleaseCommunication = false;
                        return false;
                    }
                    return true;

                case DTMState.CommunicationSet:
                case DTMState.GoingOnline:
                case DTMState.GoingOffline:

                    bool result = true;
                    // To the Parameters.
                    foreach (Handler h in mConfiguration.Handlers)
                    {
                        // Using &= keeps calling every handler after one fails, so true, false,
                        // true yields false with all three notified.
                        result &= h.OnIFdtCommunicationChanged(false);
                    }
                    if (!result)
                    {
                        return false;
                    }
                    mOnPrepareToReleaseCommunication = true;
                    OnPreparedToReleaseCommunication();
                    return true;

                default:
                    return false;
            }
        }

        protected virtual bool OnBeforePrepareToReleaseCommunication()
        {
            return true;
        }

        /// <summary>
        /// Notifies the container only while the flag is set. Any exception, including the
        /// NullReferenceException when IDtmEvents is null, is logged and not rethrown.
        /// </summary>
        public void OnPreparedToReleaseCommunication()
        {
            if (mOnPrepareToReleaseCommunication)
            {
                try
                {
                    IDtmEvents.OnPreparedToReleaseCommunication(Systemtag);
                }
                catch (Exception ex)
                {
                    KitLogger.GetErrorLogger().Error(string.Empty, ex);
                }

                mOnPrepareToReleaseCommunication = true;
            }
        }

        /// <summary>
        /// Always returns true. The state becomes Configured first, the COM object is released with
        /// errors only logged, and OnAfterReleaseCommunication runs before the field is cleared and
        /// the function list refreshed.
        /// </summary>
        internal bool ReleaseCommunication()
        {
            NewState(DTMState.Configured);

            try
            {
                if (mFdtCommunicationFunctions != null)
                {
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(mFdtCommunicationFunctions);
                }
            }
            catch (Exception ex)
            {
                KitLogger.GetErrorLogger().Error(string.Empty, ex);
            }

            OnAfterReleaseCommunication();

            // Ich bin auch nachher noch vorhanden.
            mFdtCommunicationFunctions = null;
            this.Configuration.Functions.Changed();
            return true;
        }

        protected virtual void OnAfterReleaseCommunication()
        {

        }

        /// <summary>
        /// The flag is stored even when the hook then returns false.
        /// </summary>
        internal bool SetPrivateDialogEnabled(bool value)
        {
            mPrivateDialogEnabled = value;
            return OnPrivateDialogEnabled();
        }

        /// <summary>
        /// languageId is a culture identifier, so 1033 gives "en" as the two-letter code. For an
        /// unknown id the CultureInfo constructor throws after mLanguageId has already changed but
        /// before the localization language does.
        /// </summary>
        internal bool SetLanguage(int languageId)
        {
            mLanguageId = languageId;
            // KonfigManager language are two letter ISO language code, so get the code from language id
            Ixmetia.Common.Localization.Manager.Current = new CultureInfo(languageId).TwoLetterISOLanguageName;

            bool result = OnSetLanguage(mLanguageId);

            // The function list is refreshed whatever the hook returns.
            this.Configuration.Functions.Changed();
           
            return result;
        }
        #endregion

        #region Virtual funktions...

        protected virtual bool OnInitNew(DTMDeviceType _devtyp)
        {
            return true;
        }

        protected virtual bool OnEnvironment()
        {
            return true;
        }

        protected virtual bool OnConfig(string doc)
        {
            return true;
        }

        /// <summary>
        /// By default every channel is asked in index order; &amp;= means all channels are asked
        /// even after one fails, and any failure makes PrepareToRelease skip the container
        /// notification.
        /// </summary>
        protected virtual bool OnPrepareToRelease()
        {
            bool result = true;
            for (int channelIndex = 0; channelIndex < this.Channels.Count; channelIndex++)
            {
                result &= this.Channels.Get(channelIndex).OnPrepareToRelease();
            }

            return result;
        }

        protected virtual bool OnPrepareToDelete()
        {
            return true;
        }

        protected virtual bool OnSetLanguage(int languageId)
        {
            return true;
        }

        /// <summary>
        /// Delegates to Parameters.PrepareToReleaseCommunication; only the Online branch of
        /// PrepareToReleaseCommunication calls this.
        /// </summary>
        protected virtual bool OnPrepareToReleaseCommunication()
        {
            return this.Parameters.PrepareToReleaseCommunication();
        }

        protected virtual bool OnPrivateDialogEnabled()
        {
            return true;
        }
        #endregion

        #region Properties

        /// <summary>
        /// These properties read mConfiguration on every access, so replacing a part in the
        /// configuration changes what they return.
        /// </summary>
        public Parameters Parameters
        {
            get
            {
                return mConfiguration.Parameters;
            }
        }

        public Information Information
        {
            get
            {
                return mConfiguration.Information;
            }
        }

        /// <summary>
        /// Buildhandler never creates Documentation, so it stays null unless the configuration
        /// supplied it.
        /// </summary>
        public Documentation Documentation
        {
            get
            {
                return mConfiguration.Documentation;
            }
        }

        public Persistence Persistence
        {
            get
            {
                return mConfiguration.Persistence;
            }
        }

        public Functions Functions
        {
            get
            {
                return mConfiguration.Functions;
            }
        }

        public Channels Channels
        {
            get
            {
                return mConfiguration.Channels;
            }
        }

        /// <summary>
        /// Created on first read through OnCreateTopologyManager and then reused.
        /// </summary>
        public TopologyManager TopologyManager
        {
            get
            {
                if (mMyTopologyManager == null)
                {
                    mMyTopologyManager = OnCreateTopologyManager(BO);
                }

                return mMyTopologyManager;
            }
        }

        protected virtual TopologyManager OnCreateTopologyManager(DTMBObase bo)
        {
            return new TopologyManager(bo);
        }

        public Progress Progress
        {
            get
            {
                return mProgress;
            }
        }

        public string Systemtag { get { return mSystemtag; } }
        
        /// <summary>
        /// The default is the literal "tag"; Address returns whatever this yields.
        /// </summary>
        public virtual string Tag { get { return "tag"; } }

        public DTMDeviceType DeviceType { get { return mConfiguration.DeviceType; } }

        /// <summary>
        /// Explicit IKernel member that forwards to the overridable hook below.
        /// </summary>
        Ixmetia.IDTMKitRemote.AccessRights IKernel.GetCurrentDongleUserRights()
        {
            return OnGetCurrentDongleUserRights();
        }

        /// <summary>
        /// Internal method for receiving the actual user rights used for the dongle protection. This method overrides the access
        /// rights received in config method, when needed.
        /// 
        /// Normally this method override is not required in a DTM. It is used only for special cases, where the actual user rights
        /// differs from the user rights passed in config method.
        /// 
        /// With default implementation this method returns AccessRights.NoDataRW | AccessRights.NoDeviceRW.
        /// </summary>
        /// <remarks>This method is central for dongle features (e.g. used by extended DTM Functions like rebuilding a project)</remarks>
        /// <returns>current dongle user rights or AccessRights.NoDataRW | AccessRights.NoDeviceRW per default</returns>
        protected virtual Ixmetia.IDTMKitRemote.AccessRights OnGetCurrentDongleUserRights()
        {
            return Ixmetia.IDTMKitRemote.AccessRights.NoDataRW | Ixmetia.IDTMKitRemote.AccessRights.NoDeviceRW;
        }

        public IFdtCommunication IFdtCommunication { get { return mFdtCommunicationFunctions; } }
        
        public IFdtContainer IFdtContainer { get { return mContainerCallbackFunctions; } }
       
        /// <summary>
        /// Null when no container is attached or when the container does not implement IDtmEvents.
        /// </summary>
        public IDtmEvents IDtmEvents { get { return IFdtContainer as IDtmEvents; } }

        /// <summary>
        /// Setting the current value does nothing. A change notifies the container with SysTag,
        /// which requires an attached container implementing IDtmEvents.
        /// </summary>
        public bool CanFunctionExecute
        {
            get
            {
                return mCanFunctionExecute;
            }
            set
            {
                if (value != mCanFunctionExecute)
                {
                    mCanFunctionExecute = value;
                    this.IDtmEvents.OnFunctionChanged(this.SysTag);
                }
            }
        }

        /// <summary>
        /// The business object itself serves as the IDtmFunctions2 implementation.
        /// </summary>
        public IDtmFunctions2 DtmFunctions { get { return BO; } }

        public IDtmScanEvents IDtmScanEvents { get { return IFdtContainer as IDtmScanEvents; } }

        public int LanguageId
        {
            get { return mLanguageId; }
            private set { mLanguageId = value; }
        }

        public Ixmetia.DTMKit.XML.Manager XMLManager { get { return mXMLManager; } }

        #endregion

        #region Service functions (virtual)
        /// <summary>
        /// Overridable factory called from the base constructor through Buildhandler, and only when
        /// the configuration has no Parameters; mBO is already set by then.
        /// </summary>
        protected virtual Parameters MakeParameter()
        {
            return new Ixmetia.DTMKit.Engine.Parameters(mBO);
        }

        private Information MakeInformation()
        {
            return new Information(mBO);
        }

        private Functions MakeFunctions()
        {
            return new Functions(mBO);
        }

        /// <summary>
        /// Called the same way as MakeParameter, only when the configuration has no Channels.
        /// </summary>
        protected virtual Channels MakeChannels()
        {
            return new Channels(mBO);
        }
        #endregion

        #region IDTMTrace Members

        public TraceEventHandler TraceEvent
        {
            get
            {
                return mTraceEvent;
            }
            set
            {
                mTraceEvent = value;
            }
        }

        public string SysTag { get { return Systemtag; } }       

        public string DeviceName
        {
            get
            {
                return DeviceType.VersionInformation.name;
            }
        }

        public string Address { get { return Tag; } }

        /// <summary>
        /// Empty by default, and so is DeviceProductDisplayedName.
        /// </summary>
        public virtual string DeviceFamilyDisplayedName { get { return ""; } }

        public virtual string DeviceProductDisplayedName { get { return ""; } }

        #endregion

        /// <summary>
        /// Returns null instead of throwing when KitLogger construction fails, so callers must
        /// allow for a null logger.
        /// </summary>
        public KitLogger GetLogger(string loggerName)
        {
            try
            {
                return new KitLogger(this, loggerName);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Shows a warning if the DTM does not run inside the PACTware process.
        /// </summary>
        internal void CheckInvokedContainer()
        {
            // Compares the current process name, ignoring case, with a fixed name; any other host
            // gets a localized warning dialog, which OnPactwareDialog itself skips when remote
            // controlled or when private dialogs are disabled.
            if (string.Compare(System.Diagnostics.Process.GetCurrentProcess().ProcessName, "PACTware", true) != 0)
            {
                string text = Ixmetia.Common.Localization.Manager.GetResString(Ixmetia.DTMKit.Config.DefaultResource + "MSG_PACTWARE_CONTAINER_WARNING_TEXT");
                string title = Ixmetia.Common.Localization.Manager.GetResString(Ixmetia.DTMKit.Config.DefaultResource + "MSG_PACTWARE_CONTAINER_WARNING_TITLE");
                OnPactwareWarningDialog(text, title);
            }
        }

        #region Generall

        /// <summary>
        /// A null result from loading is not cached, so the load is tried again on the next read.
        /// </summary>
        public Icon ManufacturerIcon
        {
            get
            {
                if (mManufacturerIcon == null)
                {
                    mManufacturerIcon = LoadManufacturerIcon(GetFilepathManufacturerIcon());
                }
                return mManufacturerIcon;
            }
        }

        protected abstract string GetFilepathManufacturerIcon();

        private Icon LoadManufacturerIcon(string filepath)
        {
            return Ixmetia.Common.Localization.Manager.GetIconFromFilepath(filepath);
        }

        /// <summary>
        /// Not cached: each read calls the abstract GetParameterSettings.
        /// </summary>
        public ParameterSettings ParameterSettings
        {
            get { return GetParameterSettings(); }
        }

        protected abstract ParameterSettings GetParameterSettings();

        public int GetDeviceId()
        {
            return OnGetDeviceId();
        }

        /// <summary>
        /// -1 is returned when a subclass does not supply a device id.
        /// </summary>
        protected virtual int OnGetDeviceId()
        {
            return -1;
        }

        /// <summary>
        /// Marker used to check if dtm instance is included in a persistence file or not
        /// </summary>
        public bool IsLoadedByPersistence { get; set; }

        #endregion

        #region Progress

        /// <summary>
        /// When currentValue equals maxValue, progress ends with Done, Max is left unchanged and
        /// the message is ignored. Otherwise Max is set and progress reported, so (10, 3, "x")
        /// reports 3 of 10 and (10, 10, "x") ends it.
        /// </summary>
        public void ChangeProgress(int maxValue, int currentValue, string progressMessage)
        {
            if (currentValue == maxValue)
            {
                Progress.Done();
            }
            else
            {
                Progress.Max = maxValue;
                Progress.OnProgress(currentValue, progressMessage);
            }

        }
        #endregion

        /// <summary>
        /// Access level of the current user, so it changes after Config parses a new user.
        /// </summary>
        public Ixmetia.IDTMKitRemote.AccessRights InitialUserAccessRights
        {
            get
            {
                return this.mUser.Rights.GetAccessLevel();
            }
        }


        /// <summary>
        /// Null unless the communication interface also implements IProgressBar.
        /// </summary>
        public DRASATOR.IDTMLib.ProgressBar.IProgressBar ProgressBar
        {
            get { return this.IFdtCommunication as DRASATOR.IDTMLib.ProgressBar.IProgressBar; }
        }


        #region ProcessDataConditions / Online Status

        /// <summary>
        /// Informs the container if the Online State of the DTM changed,
        /// e.g. when data was manually changed and downloaded without the
        /// scope of the Parameters-handler.
        /// </summary>
        /// <param name="onlineState">New online state, e.g. true = DTM Online</param>
        public void OnOnlineStateChanged(bool onlineState)
        {
            // Requires an attached container implementing IDtmEvents.
            IDtmEvents.OnOnlineStateChanged(Systemtag, onlineState);
        }

        public bool IsDtmRemoteControlled
        {
            get
            {
               return  ((IBO2)this.BO).IsDtmRemoteControlled;                
            }
        }

        #endregion

        #region ILogging Members


        /// <summary>
        /// FDT-level messages go to the business object's FdtLogger, and the other members write to
        /// the kernel's error logger.
        /// </summary>
        void ILogging.LogFdtInfo(string info)
        {
            BO.FdtLogger.Info(info);
        }

        void ILogging.LogInfo(string info)
        {
            ErrorLogger.Info(info);
        }

        void ILogging.LogError(string errorMessage)
        {
            ErrorLogger.Error(errorMessage);
        }

        void ILogging.LogError(string errorMessage, Exception exc)
        {
            ErrorLogger.Error(errorMessage, exc);
        }

        void ILogging.LogFdtError(string errorMessage, Exception exc)
        {
            BO.FdtLogger.Error(errorMessage, exc);
        }

        void ILogging.LogFdtError(string errorMessage)
        {
            BO.FdtLogger.Error(errorMessage);
        }

        /// <summary>
        /// Forwards to every handler in the configuration; nothing in this class calls it.
        /// </summary>
        public void OnAfterMakeKernel()
        {
            //Notification an alle handler
            foreach (Handler h in mConfiguration.Handlers)
            {
                h.OnAfterMakeKernel();
            }
        }

        #endregion
    }

    /// <summary>
    /// Carries the access level passed to UserRightsChanged; the setter is private, so the value is
    /// fixed at construction.
    /// </summary>
    public class UserRightsChangedEventArgs : EventArgs
    {
        public Ixmetia.IDTMKitRemote.AccessRights UserRights { get; private set; }

        public UserRightsChangedEventArgs(Ixmetia.IDTMKitRemote.AccessRights userRights)
        {
            this.UserRights = userRights;
        }
    }
}
