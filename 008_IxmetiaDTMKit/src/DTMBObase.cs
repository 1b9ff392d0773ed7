/*
 * Connects the FDT COM interfaces that a frame application calls on a device type manager to a
 * Kernel object that a derived class builds. Each interface call is logged, handed to the kernel
 * or one of its parts (Functions, Parameters, Information, Persistence, Channels), and any
 * exception is logged, passed to Handler.Error and rethrown as a COMException. The constructor
 * runs a fixed chain of overridable hooks: container setup, the before hook, MakeKernel, the after
 * hook, then event subscription, logger lookup and optional remoting registration. A failure in
 * that chain is only recorded as error text, which IDtm.Config and IDtm.InitNew later show and
 * turn into a false result. The class also serves kit-level interfaces that pass device events
 * asynchronously to subscribers, and it wraps a Unity container that derived classes use to
 * register and resolve services.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Collections.Specialized;

using Jigfdt.Fdt100;
using Jigfdt.COMInterop;

using Ixmetia.DTMKit.Trace;
using Ixmetia.IDTMKitRemote.Events;
using Ixmetia.DTMKit.ErrorHandling;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.FDT;
using Ixmetia.ProtocolContract;
using Ixmetia.Common.Localization;
using Ixmetia.Common.Remoting;
using Ixmetia.IDTMKit;
using Ixmetia.IDTMKit.Tracing;

using Microsoft.Practices.Unity;

using Ixmetia.DTMKit.Remoting;
using Ixmetia.IDTMKit.DtmFunctions;
using Ixmetia.IDTMKitRemote.Kernel;
using System.IO;

namespace Ixmetia.DTMKit
{
    using Handler = Ixmetia.DTMKit.ErrorHandling.Handler;
    [ComVisible(true)]
    public abstract class DTMBObase : RemotingObject, IDisposable, IDtm, IDtmInformation, IDtmParameter, IDtmActiveXInformation,
        IDtmChannel, IFdtEvents, UCOMIPersistStreamInit, UCOMIPersist, Ixmetia.IDTMKit.Tracing.IDTMTrace, Ixmetia.IDTMKitRemote.Kernel.IBO,
        IDtmFunctions2, Ixmetia.IDTMKitRemote.Kernel.IBO2, Ixmetia.IDTMKitRemote.Kernel.IBO3, IBOInternal, IDtmFunctions
    {
        /// <summary>
        /// Built once by the derived class's MakeKernel during construction; stays null if
        /// construction fails before that point, and nearly every interface member below reads it
        /// without a null check.
        /// </summary>
        protected Kernel mKernel;

        /// <summary>
        /// Stays empty while construction succeeds; the constructor's catch fills it, and
        /// IDtm.InitNew treats any non-empty value as a reason to refuse initialization.
        /// </summary>
        private string mDtmboErrorMessage = "";

        /// <summary>
        /// Name passed to mKernel.GetLogger to obtain mFdtLogger; a derived class can change it
        /// before the constructor reaches the logger lookup only through an initializer, since the
        /// lookup runs in the base constructor.
        /// </summary>
        protected string fdtLoggerName = "FDT-Calls";

        /// <summary>
        /// Guards the one-time container check in IDtm.SetLanguage; it is set only after
        /// CheckInvokedContainer returns, so a throwing check is tried again on the next
        /// SetLanguage call.
        /// </summary>
        private bool mContainerCheckIsDone;

        /// <summary>
        /// Created by the field initializer, so it exists before the constructor body and
        /// InitializeContainer run.
        /// </summary>
        private IUnityContainer mContainer = new UnityContainer();

        /// <summary>
        /// Logger for incoming FDT calls; null whenever construction threw before the logger
        /// lookup, which is the condition IDtm.Config and IDtm.InitNew test first.
        /// </summary>
        protected KitLogger mFdtLogger;

        /// <summary>
        /// Plain flag stored and returned through IBO2.IsDtmRemoteControlled; nothing else in this
        /// class reads it.
        /// </summary>
        private bool mIsDtmRemoteControlled;

        public string FdtLoggerName
        {
            get { return fdtLoggerName; }
        }


        /// <summary>
        /// Every hook called here is virtual or abstract, so the derived overrides run before the
        /// derived constructor body; derived fields set in that body are not yet assigned when
        /// MakeKernel or the hooks execute.
        /// </summary>
        public DTMBObase()
        {
            try
            {
                // KitLogger.DtmName is reached through the type, so the value is not per instance;
                // each new instance writes the full type name followed by its assembly-qualified
                // name.
                KitLogger.DtmName = this.GetType().FullName + " (" + this.GetType().AssemblyQualifiedName + ")";

                // Method to overwrite in the derived DTM
                RegisterToAssemblyResolveEvent();

                // Runs before MakeKernel so that this object is already resolvable as DTMBObase
                // and IBOInternal while the kernel is being built.
                InitializeContainer();

                OnBeforeMakeKernel();

                // If MakeKernel throws, mKernel stays null and the remaining steps, including the
                // logger lookup, are skipped.
                mKernel = MakeKernel();

                // Registers the kernel in the container; it must follow MakeKernel because it
                // reads mKernel.
                OnAfterMakeKernel();

                //Subscribe to AllGUIFunctionsClosedEvent
                mKernel.Functions.AllGUIFunctionsClosed += new EventHandler(AllGUIFunctionsClosedEventHandler);

                // From here on mFdtLogger is non-null, so an exception thrown only by the remoting
                // registration below still leaves a usable logger while mDtmboErrorMessage records
                // the failure.
                mFdtLogger = mKernel.GetLogger(fdtLoggerName);

                // Remoting registration is opt-in through the kernel, so a kernel that leaves
                // RegisterForRemoting false never exposes this object to remote callers.
                if (mKernel.RegisterForRemoting)
                    RegisterRemotingServer();

            }
            catch (Exception ex)
            {
                // The exception is not rethrown, so the COM object is still created; the text is
                // kept for IDtm.Config and IDtm.InitNew to show to the user later.
                mDtmboErrorMessage = "ERROR: " + ex.Message + " STACKTRACE: " + ex.StackTrace;
                KitLogger.WriteEventToWindowsLog(mDtmboErrorMessage);
                KitLogger.GetErrorLogger().Fatal(ex.ToString());
            }

        }

        #region Methods DTMBObase to overwrite in inherited class

        /// <summary>
        /// Called from the base constructor after InitializeContainer and OnBeforeMakeKernel; the
        /// returned kernel is stored in mKernel and must not be null, as the next constructor steps
        /// dereference it.
        /// </summary>
        protected abstract Kernel MakeKernel();

        /// <summary>
        /// Empty by default; it is the first hook in the constructor, so a derived override runs
        /// before the container and kernel are built.
        /// </summary>
        protected virtual void RegisterToAssemblyResolveEvent()
        {

        }

        /// <summary>
        /// Supplies the class ID reported by both GetClassID implementations below.
        /// </summary>
        protected abstract Guid MyGuid();

        #endregion

        public void Dispose()
        {

        }

        public Kernel Kernel
        {
            get { return mKernel; }
        }

        public KitLogger FdtLogger
        {
            get { return mFdtLogger; }
        }

        /// <summary>
        /// Empty by default; runs after the container is initialized but while mKernel is still
        /// null.
        /// </summary>
        protected virtual void OnBeforeMakeKernel()
        {

        }

        /// <summary>
        /// A derived override that does not call this base version leaves IKernel and ILogging
        /// unregistered and skips the kernel's own after-creation step.
        /// </summary>
        protected virtual void OnAfterMakeKernel()
        {
            // The same kernel instance is registered under two interfaces, so resolving either
            // IKernel or ILogging returns that one object.
            RegisterInstance<IKernel>(mKernel);
            RegisterInstance<ILogging>(mKernel);
            mKernel.OnAfterMakeKernel();
        }

        #region Methods IDTM

        //The host application calls Config after instantiating the IDtm interface and before any other method is called on this object.
        bool IDtm.Config(string user)
        {
            // A null logger means construction failed early, so the stored error text is shown in
            // a message box and false is returned without touching the kernel.
            if (mFdtLogger == null)
            {
                MessageBox.Show(this.mDtmboErrorMessage);
                return false;
            }

            // Null is logged as "null reference" because string.Format would render a null
            // argument as an empty string, which could not be told apart from an empty user name.
            if (user != null)
                mFdtLogger.Info(string.Format("IDtm.Config({0}", user));
            else
                mFdtLogger.Info(string.Format("IDtm.Config({0}","null reference"));

            try
            {
                // Unlike InitNew, this path does not check mDtmboErrorMessage, so a failure that
                // occurred after the logger was obtained still lets Config reach the kernel.
                bool result = Kernel.Config(user);
                mFdtLogger.Info(string.Format("IDtm.Config() returned {0}", result.ToString()));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.Config()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "Config failed", ex);
                // The parameterless COMException carries no message or inner exception; the
                // details exist only in the error log and in what Handler.Error records.
                throw new COMException();
            }
        }

        //The document could also contain an ActiveX Help-File (IExternalHelpX) for this DTM
        bool IDtm.Environment(string doc, IFdtContainer cont)
        {
            try
            {
                // Both arguments are turned into log text before the call; the kernel still
                // receives the original, possibly null, values.
                string sdoc = (doc == null ? "null reference" : doc);
                string scont = (cont == null ? "null reference" : cont.ToString());
                mFdtLogger.Info(string.Format("IDtm.Environment({0}, {1})", sdoc, scont));

                bool result = Kernel.Environment(doc, cont);
                mFdtLogger.Info(string.Format("IDtm.Environment() returned {0}", result.ToString()));
                return result;
            }
            catch (Exception ex)
            {
                KitLogger.WriteEventToWindowsLog(ex.ToString());
                mKernel.ErrorLogger.Error("IDtm.Environment()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "Environment failed", ex);
                throw new COMException();
            }
        }

        //The host application calls InitNew after the Environment call and before any other method call on this object.
        //If the function fails, this object can not perform any action.
        bool IDtm.InitNew(string doc)
        {
            // Same early-failure check as in IDtm.Config: with no logger the error text is shown
            // and false is returned.
            if (mFdtLogger == null)
            {
                MessageBox.Show(this.mDtmboErrorMessage);
                return false;
            }

            if (doc != null)
                mFdtLogger.Info(string.Format("IDtm.InitNew({0})", doc));
            else
                mFdtLogger.Info(string.Format("IDtm.InitNew({0})", "null reference"));

            try
            {
                // Catches failures that happened after the logger was obtained, for example in
                // remoting registration; the message is logged and shown, and the kernel's InitNew
                // is never called.
                if (this.mDtmboErrorMessage != null && this.mDtmboErrorMessage.Length > 0)
                {
                    mFdtLogger.Info(string.Format("IDtm.InitNew() returned {0}: {1}", false.ToString(), this.mDtmboErrorMessage));
                    MessageBox.Show(this.mDtmboErrorMessage);
                    return false;
                }

                bool b = Kernel.InitNew(doc);
                mFdtLogger.Info(string.Format("IDtm.InitNew() returned {0}", b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("Idtm.InitNew()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "InitNew failed", ex);
                throw new COMException();
            }
        }

        // If an error occurs, the device no longer exists and the user is informed about remaining COM objects that are still alive.
        bool IDtm.PrepareToDelete()
        {
            // Unlike Config and InitNew, this method and the following ones assume mFdtLogger is
            // set.
            mFdtLogger.Info("IDtm.PrepareToDelete()");

            try
            {
                // The kernel's result is returned unchanged; on failure it is logged, reported and
                // rethrown as a COMException with no message.
                bool b = Kernel.PrepareToDelete();
                mFdtLogger.Info(string.Format("IDtm.PrepareToDelete() returned {0}",b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.PrepareToDelete()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "PrepareToDelete failed", ex);
                throw new COMException();
            }
        }

        // Returns true if child devices may be deleted. The host application calls
        // this method during device deletion to find out whether the device object requires its child
        // objects further. Normally the implementation of this method may contain a release
        // procedure to close the TCP connection to a server, to save unsaved data, etc.
        bool IDtm.PrepareToRelease()
        {
            mFdtLogger.Info("IDtm.PrepareToRelease()");

            try
            {
                bool b = Kernel.PrepareToRelease();
                // Detaches the forwarding of the kernel's AllGUIFunctionsClosed event; removing a
                // freshly created delegate works because delegates compare equal by target and
                // method. If the kernel call above throws, the subscription stays in place.
                mKernel.Functions.AllGUIFunctionsClosed -= new EventHandler(AllGUIFunctionsClosedEventHandler);
                mFdtLogger.Info(string.Format("IDtm.PrepareToRelease() returned {0}",b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.PrepareToRelease()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "PrepareToRelease failed", ex);
                throw new COMException();
            }
        }

        //Returns true if all set values were accepted. The parameter is an automation interface
        //and can be used in subsequent calls to create Client communication devices. The
        //automation interface holds for example, the serial port and the properties of a physical
        //HART communication channel.
        bool IDtm.SetCommunication(IFdtCommunication com)
        {
            // The communication object is only described in the log through its ToString text; the
            // kernel receives the object itself.
            if (com != null)
                mFdtLogger.Info(string.Format("IDtm.SetCommunication({0})", com.ToString()));
            else
                mFdtLogger.Info(string.Format("IDtm.SetCommunication({0})", "null reference"));
            try
            {
                bool b = Kernel.SetCommunication(com);
                mFdtLogger.Info(string.Format("IDtm.SetCommunication() returned {0}", b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.SetCommunication()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "SetCommunication failed", ex);
                throw new COMException();
            }
        }


        //The host application calls this method to allow the device to get prepared for the
        //ReleaseCommunication call. Thus calls are usually requests to close a tcp/ip channel but
        //parameters might also be stored into the device.
        bool IDtm.PrepareToReleaseCommunication()
        {
            mFdtLogger.Info(string.Format("IDtm.PrepareToReleaseCommunication()"));
            try
            {
                bool b = Kernel.PrepareToReleaseCommunication();
                mFdtLogger.Info(string.Format("IDtm.PrepareToReleaseCommunication() returned {0}", b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.PrepareToReleaseCommunication()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "PrepareToReleaseCommunication failed", ex);
                throw new COMException();
            }
        }

        //The host application calls ReleaseCommunication to let the device object know that this
        //object should no longer communicate in the current network.
        bool IDtm.ReleaseCommunication()
        {
            mFdtLogger.Info("IDtm.ReleaseCommunication()");
            try
            {
                bool b = Kernel.ReleaseCommunication();
                mFdtLogger.Info(string.Format("IDtm.ReleaseCommunication() returned {0}", b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.ReleaseCommunication()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "ReleaseCommunication failed", ex);
                // Unlike most members here, this one passes a message and the original exception
                // into the COMException.
                throw new COMException("ReleaseCommunication", ex);
            }
        }

        //This function is possible to the set Confi-/Environment-Dialog enabled.
        bool IDtm.PrivateDialogEnabled(bool value)
        {
            mFdtLogger.Info(string.Format("IDtm.PrivateDialogEnabled({0})",value.ToString()));
            try
            {
                // The host's value is passed to SetPrivateDialogEnabled unchanged, and the
                // kernel's answer becomes the COM return value.
                bool b = Kernel.SetPrivateDialogEnabled(value);
                mFdtLogger.Info(string.Format("IDtm.PrivateDialogEnabled() returned {0}", b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.PrivateDialogEnabled()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "PrivateDialogEnabled failed", ex);
                throw new COMException();
            }
        }

        bool IDtm.SetLanguage(int languageId)
        {
            mFdtLogger.Info(string.Format("IDtm.SetLanguage({0})",languageId.ToString()));
            try
            {
                // The kernel's language is switched first, and only then is the one-time container
                // check run, so a throwing check turns an already applied language change into a
                // COM failure.
                bool b = Kernel.SetLanguage(languageId);

                // Providing static Environment Data to a Container which does not support this
                // interface is exactly the intended way for a standard containter behaviour (i.e. no exception should occur.)
                if(!mContainerCheckIsDone)
                {
                    // Done at most once per object, after the first successful SetLanguage call.
                    mKernel.CheckInvokedContainer();
                    mContainerCheckIsDone = true;
                }

                mFdtLogger.Info(string.Format("IDtm.SetLanguage() returned {0}",b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.SetLanguage()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "SetLanguage failed", ex);
                throw new COMException();
            }
        }

        //This method invokes a functionality. The implementation can handle subfunctions.
        //Parameters: uuid: identifier of the subfunction document.
        //doc: document in XML, MemberElement "<Parameter>" describes
        //the subfunction
        bool IDtm.InvokeFunctionRequest(string uuid, string doc)
        {
            // Only the logged text uses the placeholder; the Functions part receives the original
            // values, including null.
            string uuids = uuid == null ? "null reference" : uuid;
            string docs = doc == null ? "null reference" : doc;
            mFdtLogger.Info(string.Format("IDtm.InvokeFunctionRequest({0}, {1})",uuids ,docs));
            try
            {
                // The subfunction identifier and its XML document are routed to the kernel's
                // Functions part, not to the kernel itself.
                bool b = Kernel.Functions.InvokeFunctionRequest(uuid, doc);
                mFdtLogger.Info(string.Format("IDtm.InvokeFunctionRequest() returned {0}",b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.InvokeFunctionRequest()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "InvokeFunctionRequest failed", ex);
                throw new COMException();
            }
        }

        //Returns an XML Document with all available functions.
        string IDtm.GetFunctions(string doc)
        {
            if (doc != null)
                mFdtLogger.Info(string.Format("IDtm.GetFunctions({0})",doc));
            else
                mFdtLogger.Info(string.Format("IDtm.GetFunctions({0})","null reference"));

            try
            {
                // The whole returned XML document is written to the FDT log.
                string result = Kernel.Functions.GetFunctions(doc);
                mFdtLogger.Info(string.Format("IDtm.GetFunctions() returned {0}",result));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtm.GetFunctions()", ex);

                Handler.Error(ErrorNumber.FDT_Call, "GetFunctions failed", ex);
                throw new COMException();
            }
        }
        #endregion

        #region Methods IDTMInformation
        string IDtmInformation.GetInformation()
        {
            mFdtLogger.Info("IDtmInformation.GetInformation()");
            try
            {
                // The returned document comes from the kernel's Information part and is also
                // written to the log in full.
                string result =  mKernel.Information.GetInformation();
                mFdtLogger.Info(string.Format("IDtmInformation.GetInformation() returned {0}",result));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtmInformation.GetInformation()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "GetInformation failed", ex);
                throw new COMException("GetInformation", ex);
            }
        }
        #endregion

        #region Methods IDTMEvents

        void IFdtEvents.OnLockDataSet(string systemTag, string userName)
        {
            string s = systemTag == null ? "null reference" : systemTag;
            string u = userName == null ? "null reference" : userName;
            mFdtLogger.Info(string.Format("IFdtEvents.OnLockDataSet({0},{1})",s,u));

                try
                {
                    // Only the user name reaches the Parameters part; the system tag is used
                    // solely for the log entry.
                    mKernel.Parameters.OnLockDataSet(userName);
                }
                catch (Exception ex)
                {
                    mKernel.ErrorLogger.Error("IFdtEvents.OnLockDataSet()", ex);
                    Handler.Error(ErrorNumber.FDT_Call, "GetInformation failed", ex);
                    throw new COMException("GetInformation", ex);
                }
        }

        bool IFdtEvents.OnUnlockDataSet(string systemTag, string userName)
        {
            string s = systemTag == null ? "null reference" : systemTag;
            string u = userName == null ? "null reference" : userName;
            mFdtLogger.Info(string.Format("IFdtEvents.OnUnlockDataSet({0},{1})", s, u));
                try
                {
                    // The Boolean answer of the Parameters part is returned to the caller
                    // unchanged, after being logged.
                    bool result = mKernel.Parameters.OnUnlockDataSet(userName);
                    mFdtLogger.Info("IFdtEvents.OnUnlockDataSet():" + result.ToString());
                    return result;
                }
                catch (Exception ex)
                {
                    mKernel.ErrorLogger.Error("IFdtEvents.OnUnlockDataSet()", ex);
                    Handler.Error(ErrorNumber.FDT_Call, "GetInformation failed", ex);
                    throw new COMException("GetInformation", ex);
                }
        }

        void IFdtEvents.OnParameterChanged(string systemTag, string parameterDocument)
        {
            // Only logged; no kernel part is told about the change. Null arguments appear in the
            // log as empty text.
            mFdtLogger.Info(string.Format("IFdtEvents.OnParameterChanged({0},{1})",systemTag,parameterDocument));
        }

        void IFdtEvents.OnChildParameterChanged(string systemTag)
        {
            // Like OnParameterChanged, this event is only logged and has no effect on kernel
            // state.
            if (systemTag != null)
            {
                mFdtLogger.Info(string.Format("IFdtEvents.OnChildParameterChanged({0})", systemTag));
            }
            else
            {
                mFdtLogger.Info(string.Format("IFdtEvents.OnChildParameterChanged({0})", "null reference"));
            }
        }
        #endregion

        #region Methods IDTMParameter
        string IDtmParameter.GetParameters(string path)
        {
            if (path != null)
                mFdtLogger.Info(string.Format("IDtmParameter.GetParameters({0})",path));
            else
                mFdtLogger.Info(string.Format("IDtmParameter.GetParameters({0})","null reference"));

            try
            {
                // The path is passed through unchanged, null included, and the returned parameter
                // document is logged in full.
                string result = mKernel.Parameters.GetParameters(path);
                mFdtLogger.Info(string.Format("IDtmParameter.GetParameters() returned {0}",result));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtmParameter.GetParameters()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "GetParameters failed", ex);
                throw new COMException();
            }
        }

        bool IDtmParameter.SetParameters(string path, string xmldoc)
        {
            string p = path == null ? "null reference" : path;
            string xml = xmldoc == null ? "null reference" : xmldoc;
            mFdtLogger.Info(string.Format("IDtmParameter.SetParameters({0},{1})", p, xml));

            try
            {
                // Both the path and the XML document go to the Parameters part; its Boolean result
                // tells the host whether the values were accepted.
                bool b = mKernel.Parameters.SetParameters(path, xmldoc);
                mFdtLogger.Info(string.Format("IDtmParameter.SetParameters() returned {0}",b.ToString()));
                return b;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtmParameter.SetParameters()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "SetParameters failed", ex);
                throw new COMException();
            }
        }
        #endregion

        #region Methods IDTMActiveXInformation
        string IDtmActiveXInformation.GetActiveXGuid(string fcall)
        {
            if (fcall != null)
                mFdtLogger.Info(string.Format("IDtmActiveXInformation.GetActiveXGuid({0})",fcall));
            else
                mFdtLogger.Info(string.Format("IDtmActiveXInformation.GetActiveXGuid({0})","null reference"));

            try
            {
                // The function call text is resolved by the Functions part; the same pattern is
                // used for the ProgId below.
                string result = mKernel.Functions.GetActiveXGuid(fcall);
                mFdtLogger.Info(string.Format("IDtmActiveXInformation.GetActiveXGuid() returned {0}",result));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtmActiveXInformation.GetActiveXGuid()",ex);

                Handler.Error(ErrorNumber.FDT_Call, "GetActiveXGuid failed", ex);
                throw new COMException();
            }
        }

        string IDtmActiveXInformation.GetActiveXProgId(string fcall)
        {
            if (fcall != null)
                mFdtLogger.Info(string.Format("IDtmActiveXInformation.GetActiveXProgId({0})",fcall));
            else
                mFdtLogger.Info(string.Format("IDtmActiveXInformation.GetActiveXProgId({0})","null reference"));

            try
            {
                string result = mKernel.Functions.GetActiveXProgId(fcall);
                mFdtLogger.Info(string.Format("IDtmActiveXInformation.GetActiveXProgId() returned {0}",result));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtmActiveXInformation.GetActiveXProgId()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "GetActiveXProgId failed", ex);
                throw new COMException();
            }
        }
        #endregion

        #region Methods IDTMChannel
        IFdtChannelCollection IDtmChannel.GetChannels()
        {
            mFdtLogger.Info("IDTMChannel.GetChannels()");
            try
            {
                // Returns the kernel's live channel collection itself rather than a copy; a null
                // collection fails at the ToString or Count call and ends in the catch.
                IFdtChannelCollection result = mKernel.Channels;
                mFdtLogger.Info(string.Format("IDtmChannel.GetChannels() returned {0} , Channels.Count: {1}",result.ToString(), result.Count.ToString()));
                return result;
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("IDtmChannel.GetChannels()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "GetChannels failed", ex);
                throw new COMException();
            }
        }

        #endregion

        #region Methods UCOMIPersistStreamInit

        void UCOMIPersistStreamInit.InitNew()
        {
            mFdtLogger.Info("Jigfdt.COMInterop.UCOMIPersistStreamInit.InitNew()");
            try
            {
                // Delegated to the kernel's Persistence part; this is separate from IDtm.InitNew
                // and does not check mDtmboErrorMessage.
                mKernel.Persistence.InitNew();
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("Jigfdt.COMInterop.UCOMIPersistStreamInit.InitNew()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "UCOMIPersistStreamInit.InitNew failed", ex);
                throw new COMException();
            }
        }

        int UCOMIPersistStreamInit.IsDirty()
        {
            // Returns the constant 0 for every call; no kernel state is consulted.
            return 0;
        }

        void UCOMIPersist.GetClassID(out Guid guid)
        {
            // Both persistence interfaces report the same class ID, taken from the derived class's
            // MyGuid.
            guid = MyGuid();
        }

        void UCOMIPersistStreamInit.GetClassID(out Guid guid)
        {
            guid = MyGuid();
        }

        void UCOMIPersistStreamInit.GetSizeMax(out long size)
        {
            // Reports a fixed size regardless of what the kernel would actually write.
            size = 3333;
        }

        void UCOMIPersistStreamInit.Load(UCOMIStream stream)
        {
            string s = stream == null ? "null reference" : stream.ToString();
            mFdtLogger.Info(string.Format("Jigfdt.COMInterop.UCOMIPersistStreamInit.Load({0})",s));
            try
            {
                // Set before loading starts, so it stays true even when Persistence.Load then
                // throws.
                mKernel.IsLoadedByPersistence = true;

                mKernel.Persistence.Load(stream);
            }
            catch (PersistenceLoadException pEx)
            {
                mKernel.ErrorLogger.Error("Jigfdt.COMInterop.UCOMIPersistStreamInit.Load()", pEx);
                // A load-specific failure is shown to the user in a message box and is not passed
                // to Handler.Error; any other exception takes the branch below instead. Both end
                // in a COMException that carries the original exception.
                MessageBox.Show(pEx.Message, "Load Exception");
                throw new COMException("persist", pEx);
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("Jigfdt.COMInterop.UCOMIPersistStreamInit.Load()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "UCOMIPersistStreamInit.Load", ex);
                throw new COMException("persist", ex);
            }

        }

        void UCOMIPersistStreamInit.Save(UCOMIStream stream, bool b)
        {
            string s = stream == null ? "null reference" : stream.ToString();
            mFdtLogger.Info(string.Format("Jigfdt.COMInterop.UCOMIpersistStreamInit.Save({0},{1}",s,b.ToString()));
            try
            {
                // The second argument received by Save is only logged; the Persistence part
                // receives just the stream.
                mKernel.Persistence.Save(stream);
            }
            catch (Exception ex)
            {
                mKernel.ErrorLogger.Error("Jigfdt.COMInterop.UCOMIPersistStreamInit.Save()", ex);
                Handler.Error(ErrorNumber.FDT_Call, "UCOMIPersistStreamInit.Save", ex);
                throw new COMException("persist", ex);
            }
        }
        #endregion

        #region Implementations of IDTMBase

        /// <summary>
        /// No backing field here: both accessors go straight to the kernel, so they require mKernel
        /// to be set.
        /// </summary>
        public TraceEventHandler TraceEvent
        {
            set { mKernel.TraceEvent = value; }
            get { return mKernel.TraceEvent; }
        }

        public string SysTag
        {
            get { return mKernel.SysTag; }
        }

        public string DeviceName
        {
            get { return mKernel.DeviceName; }
        }

        public string Address
        {
            get { return mKernel.Address; }
        }

        /// <summary>
        /// Returns an empty string unless a derived class overrides it; the same default applies to
        /// CompanyLogoFile.
        /// </summary>
        public virtual string DeviceIconFile
        {
            get { return ""; }
        }

        public virtual string CompanyLogoFile
        {
            get { return ""; }
        }

        /// <summary>
        /// Set the language of the device gui.
        /// </summary>
        /// <param name="language">Two letter language id like 'en'</param>
        void IBO.SetUserLanguage(string language)
        {
            // Only codes present in the localization manager's list are accepted; any other code
            // is ignored without an error or log entry.
            foreach (string availabelLanguage in GetAvailableUserLanguages())
            {
                // StringDictionary stores its keys in lowercase and == compares ordinally, so "en"
                // can match but "EN" never does.
                if(availabelLanguage == language)
                {
                    // Example: "de" is converted to the LCID of the German neutral culture and
                    // passed to the kernel. This calls mKernel.SetLanguage directly, so no FDT log
                    // entry is written and the one-time container check of IDtm.SetLanguage is not
                    // run.
                    int lcid = System.Globalization.CultureInfo.GetCultureInfo(language).LCID;
                    mKernel.SetLanguage(lcid);
                    break;
                }
            }
        }

        int IBO.UserLanguage
        {
            get {return Kernel.LanguageId;}
        }

        bool IBO.IsOnline()
        {
            // True only for DTMState.Online; every other state reports offline.
            if(mKernel.State == DTMState.Online)
                return true;
            return false;
        }

        IParameters IBO.Parameters
        {
            get { return GetIParameters(); }
        }

        IOnlineManager IBO.OnlineManager
        {
            get { return GetIOnlineManager(); }
        }

        /// <summary>
        /// Use this to provide an online manager for onlinefunctions
        /// of derived DTMs.
        /// </summary>
        /// <returns>IOnlineManager</returns>
        protected virtual IOnlineManager GetIOnlineManager()
        {
            // Default is null, so IBO.OnlineManager yields null unless a derived class overrides
            // this.
            return null;
        }

        /// <summary>
        /// Use this to provide an iparameters interface for parametersserver support
        /// of derived DTMs.
        /// </summary>
        /// <returns>IParameters interface</returns>
        protected virtual IParameters GetIParameters()
        {
            // Default is null, so IBO.Parameters yields null unless a derived class overrides
            // this.
            return null;
        }

        string[] IBO.AvailableUserLanguages
        {
            get { return GetAvailableUserLanguages(); }
        }

        protected string[] GetAvailableUserLanguages()
        {
            // The keys of the manager's dictionary are the language codes; the values are not used
            // here.
            StringDictionary languageCodes = Ixmetia.Common.Localization.Manager.AvailableLanguages;
            if(languageCodes.Count > 0)
            {
                string[] languages = new string[languageCodes.Count];
                int i = 0;
                foreach(string languageCode in languageCodes.Keys)
                {
                    languages[i] = languageCode;
                    i++;
                }
                return languages;
            }
            // No available languages yields null rather than an empty array.
            return null;
        }

        /// <summary>
        /// Returns all sub device pluggins which are selectable through
        /// the device gui ( transfer -> transfer... -> tree view)
        /// </summary>
        int[] IBO.EnabledDeviceIndexes
        {
            get { return GetEnabledSubDeviceIndexes(); }
        }

        /// <summary>
        /// Overwrite this in a derived base class to give a list of the sub device pluggins
        /// to be enabled for the transfer dialog. (See also IBO.EnabledDeviceIndexes)
        /// </summary>
        /// <returns></returns>
        protected virtual int[] GetEnabledSubDeviceIndexes()
        {
            // Default is an empty array, so no sub-device index is enabled unless a derived class
            // overrides this.
            int[] indices = {};
            return indices;
        }

        string IBO2.DtmVersion
        {
            // Read from the kernel's Information part on each access.
            get { return mKernel.Information.VersionNumber; }
        }

        string IBO2.GetInstallpath()
        {
            return GetInstallPath();
        }

        /// <summary>
        /// Default is an empty string; IBO2.GetInstallpath returns whatever an override supplies.
        /// </summary>
        protected virtual string GetInstallPath()
        {
            return string.Empty;
        }

        bool IBO2.IsDtmRemoteControlled
        {
            get { return mIsDtmRemoteControlled; }
            set { this.mIsDtmRemoteControlled = value; }
        }

        //Only called within a concrete DTM-class
        public event ProgressChangedEventHandler ProgressChanged;

        public event ErrorOccurredEventHandler ErrorOccurred;

        public event DeviceTransferFinishedEventHandler DeviceTransferFinished;

        void IBOInternal.RaiseDeviceTransferFinishedEvent(string requestUuid)
        {
            // Each Raise method below follows this pattern: it copies the invocation list, starts
            // every subscriber asynchronously with BeginInvoke so a slow handler cannot block the
            // caller or the other handlers, and removes a handler whose call could not be started.
            if (this.DeviceTransferFinished != null)
            {
                DeviceTransferFinishedEventHandler ttemp = null;
                Delegate[] dell = null;
                try
                {
                    // The list is a snapshot, so removing a handler inside the loop does not
                    // disturb the iteration.
                    dell = this.DeviceTransferFinished.GetInvocationList();
                }
                catch (System.MemberAccessException)
                {
                    throw;
                }
                if (dell != null)
                {
                    foreach (Delegate d in dell)
                    {
                        try
                        {
                            ttemp = (DeviceTransferFinishedEventHandler)d;
                            // With BeginInvoke, an exception thrown inside the handler itself
                            // surfaces only at EndInvoke, which is never called here; the catch
                            // below sees only failures to start the call.
                            ttemp.BeginInvoke(new DeviceTransferFinishedEventArgs(requestUuid), null, null);
                        }
                        catch (Exception e)
                        {
                            // The failing handler is unsubscribed and the loop goes on to the next
                            // subscriber, so one broken subscriber does not stop delivery to the
                            // rest.
                            this.DeviceTransferFinished -= ttemp;
                            mKernel.ErrorLogger.Error("RaiseDeviceTransferFinishedEvent for remote plugin failed", e);
                        }
                    }
                }
            }
        }
        void IBOInternal.RaiseProgressChangedEvent(int progressPercent, string progressText, bool progressOn)
        {
            if (this.ProgressChanged != null)
            {
                ProgressChangedEventHandler temp = null;
                Delegate[] del = null;
                try
                {
                    del = this.ProgressChanged.GetInvocationList();
                }
                catch (System.MemberAccessException)
                {
                    throw;
                }
                if (del != null)
                {
                    foreach (Delegate d in del)
                    {
                        try
                        {
                            temp = (ProgressChangedEventHandler)d;
                            // Each subscriber gets its own ProgressChangedEventArgs instance built
                            // from the same three values.
                            temp.BeginInvoke(new ProgressChangedEventArgs(progressPercent, progressText, progressOn), null, null);
                        }
                        catch (Exception e)
                        {
                            this.ProgressChanged -= temp;
                            mKernel.ErrorLogger.Error("RaiseProgressChangedEvent for remote plugin failed", e);
                        }
                    }
                }
            }
        }

        void IBOInternal.RaiseErrorOccurredEvent(string errorMessage)
        {
            if (this.ErrorOccurred != null)
            {
                ErrorOccurredEventHandler temp = null;
                Delegate[] del = null;
                try
                {
                    del = this.ErrorOccurred.GetInvocationList();
                }
                catch (System.MemberAccessException)
                {
                    throw;
                }
                if (del != null)
                {
                    foreach (Delegate d in del)
                    {
                        try
                        {
                            temp = (ErrorOccurredEventHandler)d;
                            // Only the message text is passed on; the exception behind the error
                            // is not part of the event arguments.
                            temp.BeginInvoke(new ErrorOccurredEventArgs(errorMessage), null, null);
                        }
                        catch (Exception e)
                        {
                            this.ErrorOccurred -= temp;
                            mKernel.ErrorLogger.Error("RaiseErrorOccurredEvent for remote plugin failed", e);
                        }
                    }
                }
            }
        }


        void IBOInternal.RaiseResetExecutedEvent()
        {
            if (this.ResetExecuted != null)
            {
                ResetExecutedEventHandler temp = null;
                Delegate[] del = null;
                try
                {
                    del = this.ResetExecuted.GetInvocationList();
                }
                catch (System.MemberAccessException)
                {
                    throw;
                }
                if (del != null)
                {
                    foreach (Delegate d in del)
                    {
                        try
                        {
                            temp = (ResetExecutedEventHandler)d;
                            // The reset handlers take no arguments, so only the callback and state
                            // parameters, both null, are passed.
                            temp.BeginInvoke(null,null);
                        }
                        catch (Exception e)
                        {
                            this.ResetExecuted -= temp;
                            mKernel.ErrorLogger.Error("RaiseResetExecutedEvent for remote plugin failed", e);
                        }
                    }
                }
            }
        }

        void IBOInternal.RaiseResetFinishedEvent()
        {
            if (this.ResetFinished != null)
            {
                ResetFinishedEventHandler temp = null;
                Delegate[] del = null;
                try
                {
                    del = this.ResetFinished.GetInvocationList();
                }
                catch (System.MemberAccessException)
                {
                    throw;
                }
                if (del != null)
                {
                    foreach (Delegate d in del)
                    {
                        try
                        {
                            temp = (ResetFinishedEventHandler)d;
                            // Same argument-free delivery as the reset-executed event above.
                            temp.BeginInvoke(null, null);
                        }
                        catch (Exception e)
                        {
                            this.ResetFinished -= temp;
                            mKernel.ErrorLogger.Error("RaiseResetFinishedEvent for remote plugin failed", e);
                        }
                    }
                }
            }
        }

        void IBOInternal.RaiseDeviceTransferStartedEvent(string requestUuid, string ioCommand)
        {
            if (this.DeviceTransferStarted != null)
            {
                DeviceTransferStartedEventHandler temp = null;
                Delegate[] del = null;
                try
                {
                    del = this.DeviceTransferStarted.GetInvocationList();
                }
                catch (System.MemberAccessException)
                {
                    throw;
                }
                if (del != null)
                {
                    foreach (Delegate d in del)
                    {
                        try
                        {
                            temp = (DeviceTransferStartedEventHandler)d;
                            // The request identifier and the I/O command are passed together, so a
                            // subscriber can match this start with the later transfer-finished
                            // event for the same request.
                            temp.BeginInvoke(new DeviceTransferStartedEventArgs(requestUuid, ioCommand), null, null);
                        }
                        catch (Exception e)
                        {
                            this.DeviceTransferStarted -= temp;
                            mKernel.ErrorLogger.Error("RaiseDeviceTransferStartedEvent for remote plugin failed", e);
                        }
                    }
                }
            }
        }

        public event ResetExecutedEventHandler ResetExecuted;
        public event ResetFinishedEventHandler ResetFinished;

        public event DeviceTransferStartedEventHandler DeviceTransferStarted;
        #endregion

        #region IDtmFunctions.AllGUIFunctionsClosed
        public event EventHandler AllGUIFunctionsClosed;

        /// <summary>
        /// Subscribed to the kernel's Functions event in the constructor and detached in
        /// IDtm.PrepareToRelease.
        /// </summary>
        private void AllGUIFunctionsClosedEventHandler(Object sender, EventArgs eventArgs)
        {
            //forward AllGUIFunctionsClosedEvent from the functions class
            if (AllGUIFunctionsClosed != null)
            {
                // The event is raised again with this object as the sender rather than the
                // kernel's functions object, so subscribers see the DTM as the source.
                AllGUIFunctionsClosed(this, eventArgs);
            }
        }

        /// <summary>
        /// Returns a list of all open functions
        /// </summary>
        /// <returns></returns>
        List<IDtmPo> IDtmFunctions.GetAllOpenDtmFunctions()
        {
            // Returns a new list built from the open functions' values, so callers can change it
            // without affecting the kernel; with no kernel or Functions part the list is empty.
            if (mKernel != null && mKernel.Functions != null)
            {
                return new List<IDtmPo>(mKernel.Functions.OpenedGUIFunctions.Values);
            }
            return new List<IDtmPo>();
        }

        /// <summary>
        /// Returns a dtm function for the id if it exists
        /// </summary>
        /// <param name="functionId"></param>
        /// <returns></returns>
        IDtmPo IDtmFunctions.GetDtmFunction(int functionId)
        {
            if (mKernel != null && mKernel.Functions != null)
            {
                // List.Find returns the first open function whose FunctionId matches, or null when
                // none does.
                return new List<IDtmPo>(mKernel.Functions.OpenedGUIFunctions.Values).Find(po => po.FunctionId == functionId);
            }
            return null;
        }

        #endregion

        #region IDtmFunctions2
        bool IDtmFunctions2.CloseAllGUIRequest()
        {
            // Closing is only possible when the kernel's event sink also implements IFdtActiveX;
            // otherwise false is returned and no close is requested.
            IFdtActiveX IFdtActiveXServer = mKernel.IDtmEvents as IFdtActiveX;
            if (IFdtActiveXServer != null)
            {
                // Walks the identifiers of all opened GUI functions; with none open the loop is
                // skipped and the result is true.
                foreach (string uuid in mKernel.Functions.OpenedGUIFunctions.Keys)
                {
                    // Stops at the first refused close and returns false; controls closed earlier
                    // in the loop stay closed.
                    if (IFdtActiveXServer.CloseActiveXControlRequest(uuid) == false)
                    {
                        return false;
                    }
                }
                return true;
            }
            return false;
        }
    #endregion
        #region Methods related to undlying container

        /// <summary>
        /// Resolves a Unity dependency
        /// </summary>
        public T Resolve<T>()
        {
            // Resolves from the container created for this instance, so registrations made in
            // InitializeContainer, OnAfterMakeKernel or derived hooks are visible here.
            return mContainer.Resolve<T>();
        }

        /// <summary>
        /// Registers an instance to be provided via Unity
        /// </summary>
        protected void RegisterInstance<T>(T instance)
        {
            // A later registration for the same type replaces the earlier one, as Unity keeps the
            // last registered instance for a type.
            mContainer.RegisterInstance<T>(instance);
        }

        /// <summary>
        /// Registers a type to be created via Unity every time
        /// </summary>
        protected void RegisterType<T1, T2>()
            where T2: T1
        {
            // Unity's default lifetime applies, so each Resolve of T1 creates a new T2.
            mContainer.RegisterType<T1, T2>();
        }

        /// <summary>
        /// Registers a type to be created via Unity as Singleton
        /// </summary>
        protected void RegisterTypeSingleton<T1, T2>()
            where T2 : T1
        {
            // ContainerControlledLifetimeManager makes the container create T2 once and return
            // that same instance on every later Resolve of T1.
            mContainer.RegisterType<T1, T2>(new ContainerControlledLifetimeManager());
        }

        /// <summary>
        /// Default implementation of the container
        /// </summary>
        public virtual void InitializeContainer()
        {
            // Runs from the constructor before MakeKernel; an override that does not call this
            // base version leaves DTMBObase and IBOInternal unresolvable.
            mContainer.RegisterInstance<DTMBObase>(this);
            mContainer.RegisterInstance<IBOInternal>(this);
        }
        #endregion
    }
}
