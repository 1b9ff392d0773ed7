using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;

using Ixmetia.DTMKit.Trace;
using Ixmetia.DTMKit.XML;


using Jigfdt.Fdt100;
using Ixmetia.ProtocolContract;
using Ixmetia.IDTMKit.DtmFunctions;
using System.Reflection;

namespace Ixmetia.DTMKit
{
    public class NamespaceDoc
    {
    }

    public class ResourceConfig
    {
    }

    /// <summary>
    /// Basis für alle DTM Formen
    /// </summary>
    public class DTMPO : UserControl, Jigfdt.Fdt100.IDtmActiveXControl, IDtm2Component, IDtmpoCommDtm,
        Ixmetia.IDTMKit.DtmFunctions.IDtmPo, IViewActivityTransmitter
    {
        #region Attribute
        /// <summary>
        /// The DTM business object this function belongs to
        /// </summary>
        public DTMBObase DTM;

        /// <summary>
        /// Id from the PO-DTM, needed for closing the form and unregistering the function
        /// </summary>
        protected string InvokeId;

        /// <summary>
        /// Variable for IsEmbeddedControl property
        /// </summary>
        private bool               mIsEmbeddedControl;

        /// <summary>
        /// Variable for DTM2DataSet property
        /// </summary>
        private Ixmetia.DTMKit.DeviceDescription.IParameterDataSetBase mDtm2DataSet;

        /// <summary>
        /// Variable for DTMFunction property
        /// </summary>
        protected Ixmetia.DTMKit.Engine.Function mDTMFunction = null;

        private bool mPrepareToReleaseExecuted;
#endregion

        #region Properties
        /// <summary>
        /// Property for IsEmbeddedControl
        /// </summary>
        public bool IsEmbeddedControl
        {
            get { return mIsEmbeddedControl; }
            set { mIsEmbeddedControl = value; }
        }

        /// <summary>
        /// Property for DTM2DataSet
        /// </summary>
        public Ixmetia.DTMKit.DeviceDescription.IParameterDataSetBase DTM2DataSet
        {
            get { return mDtm2DataSet; }
        }

        /// <summary>
        /// Property for DTMFunction
        /// </summary>
        public Ixmetia.DTMKit.Engine.Function DTMFunction
        {
            get { return mDTMFunction; }
        }

        #endregion

        #region Construction and Destruction
        /// <summary>
        /// Initialisiert eine neue Instanz der <see cref="DTMPO"/> Klasse
        /// </summary>
        public DTMPO()
        {
            try
            {
                //
                // Erforderlich für die Windows Form-Designerunterstützung
                //
                InitializeComponent();

                Ixmetia.Common.Localization.Manager.SetLocale();

                Childs = new List<IDtm2Component>();
            }
            catch (Exception ex)
            {
                KitLogger.GetErrorLogger().Error(ex.ToString());
                throw;
            }
        }
        #endregion

#region Fdt100 Interface IDtmActiveXControl
        /// <summary>
        /// Initializes the function.
        /// The PO-DTM sends the FDT-DTM the call for opening the function. This interface gives
        /// the possibility to the PO-DTM to bring other informations to the FDT-DTM
        /// 
        /// Quote from the FDT-Document: This method is used by an FDT-DTM to introduce itself to FDT
        /// The DTM.OpenDialog of the FDT-PO invokes the Ini method after creating the device type specific DTM on the device to initialize.
        /// </summary>
        /// <param name="invokeId">id from PO-DTM, needed for closing the Form and unregister the InvokeID</param>
        /// <param name="fcall">Xml-String with threads and functioncalls</param>
        /// <param name="dtm">Dtm, can be casted to a DTMBObase</param>
        /// <returns>Return true by success</returns>
        bool IDtmActiveXControl.Init(string invokeId, string fcall, IDtm dtm)
        {
            // The invoke id is stored before anything can fail, so the catch below and a later
            // close can unregister under the same id.
            InvokeId = invokeId;
            try
            {
                // The cast throws if the host hands over an IDtm that is not a DTMBObase; the
                // catch turns that into a COMException.
                DTM = (DTMBObase)dtm; 
                XMLFunctionCall fi = new XMLFunctionCall(DTM.Kernel.XMLManager);

                // When the function call XML cannot be parsed, the manager has already reported
                // the error; nothing is registered yet, so returning false leaves no state behind.
                if (!fi.Load(fcall))
                {
                    return false;
                }

                // The GUI function is registered before the lookup, so every failure after this
                // point must unregister it, which the catch does.
                DTM.Kernel.Functions.RegisterGUIFunction(InvokeId, this);

                int nFunctionId = fi.FunctionId;

                mDTMFunction = DTM.Kernel.Configuration.Functions.List.Get(nFunctionId);

                // An unknown function id is logged but not fatal: the control still opens, it just
                // never marks a function as opened or closed.
                if(mDTMFunction == null)
                {
                    string s = "Can't find function with id '{0}' in function list.";
                    DTM.Kernel.ErrorLogger.Error(string.Format(s, nFunctionId));
                }

                // Init looks the function up again and calls OnInit even when the id is unknown,
                // so derived controls must accept a null DTMFunction.
                Init(nFunctionId);
            }
            catch (Exception ex)
            {
                // Undoes the registration above. If the failure was the DTMBObase cast, DTM is
                // still null here and this line throws instead.
                DTM.Kernel.Functions.UnregisterGUIFunction(InvokeId);
                throw new COMException("Error while loading OCX!\n\n" + ex);
            }

            // Opening disables the function and marks it opened so the host cannot start it twice;
            // PrepareToRelease reverses both flags in its finally block.
            if (mDTMFunction != null)
            {
                mDTMFunction.IsEnabled = false;
                mDTMFunction.IsOpened = true;
                DTM.Kernel.IDtmEvents.OnFunctionChanged(DTM.Kernel.Systemtag);
            }
            return true;
        }
#endregion

        /// <summary>
        /// Initializes the function with the given id and calls OnInit.
        /// </summary>
        /// <param name="functionId">FunctionId = -1 if no function id was given.</param>
        private void Init(int functionId)
        {
            // A functionId of -1 (embedded use) is expected to find no function, so only OnInit
            // runs.
            Ixmetia.DTMKit.Engine.Function dtmFunction = DTM.Kernel.Configuration.Functions.List.Get(functionId);
            if (dtmFunction != null)
            {
                dtmFunction.Init();
            }
            //Initialize the FDT-Context-Menu
            OnInit(functionId);
        }

        /// <summary>
        /// This method is used by an FDT-PO or a host program to invoke an activeX FDT-PO or DTM from .NET.
        /// </summary>
        /// <param name="functionId"></param>
        /// <param name="bo"></param>
        bool IDtmpoCommDtm.Init(int functionId, Ixmetia.DTMKit.DTMBObase bo)
        {
            var fi = new XMLFunctionCall(bo.Kernel.XMLManager);

            // A fresh GUID gives each .NET-side open its own invoke id, because no PO-DTM supplies
            // one on this path.
            string invokeId = Guid.NewGuid().ToString();

            // Builds the same function call XML a PO-DTM would send and goes through the ActiveX
            // Init, so both entry points share one setup path.
            var result = ((IDtmActiveXControl)this).Init(invokeId, fi.ToXML(functionId), (IDtm)bo);

            // The hook runs even when Init returned false, so overrides should check the result
            // through DTMFunction rather than assume success.
            OnAfterIDtmpoCommDtmInit(functionId, bo);

            return result; 
        }

        /// <summary>
        /// Event for handling code after PO Function is initialized
        /// </summary>
        /// <param name="functionId"></param>
        /// <param name="bo"></param>
        protected virtual void OnAfterIDtmpoCommDtmInit(int functionId, Ixmetia.DTMKit.DTMBObase bo)
        {
        }

        /// <summary>
        /// This function is called by the .NET host when the formDI object is being unloaded from memory. 
        /// This function is the .NET or COM analogue of Detach, and allows the DTM to inform the device 
        /// about the closing of the formDI object.
        /// </summary>
        bool IDtmpoCommDtm.PrepareToRelease()
        {
            return ((IDtmActiveXControl)this).PrepareToRelease();
        }

        /// <summary>
        /// Embedded setup: no invoke id and no kernel registration. CloseRequest therefore releases
        /// through PrepareToReleaseDTM2 instead of the kernel.
        /// </summary>
        public virtual void InitDtm2(Ixmetia.DTMKit.DeviceDescription.IParameterDataSetBase dataSet, DTMBObase bo)
        {
            mIsEmbeddedControl = true;
            DTM = bo;
            mDtm2DataSet = dataSet;
            Init(-1);
        }

        public virtual void PrepareToReleaseDTM2()
        {
        }

        public List<IDtm2Component> Childs { get; protected set; }

        public virtual void OnlineStateChanged(bool isOnline)
        {
            
        }

        #region PrepareToRelease
        /// <summary>
        /// Invokes an asynchronous DTM.PrepareToRelease call on the FDT-DTM
        /// </summary>
        /// <returns>Return true by Success</returns>
        bool IDtmActiveXControl.PrepareToRelease()
        {
            // A false result from OnDialogClosing vetoes the close: nothing is unregistered and
            // the function stays opened.
            bool bResult = OnDialogClosing();
            // This flag is set even when closing was vetoed, so it records that the request ran,
            // not that the dialog actually closed.
            mPrepareToReleaseExecuted = true;

            if(bResult == true)
            {
                try
                {
                    //If FunctionId==-1 with had no function-call -> done directly by the DTM-GUI -> We only got a device-function and maybe a group-function
                    if (mDTMFunction != null)
                    {
                        OnPrepareToRelease();

                        DTM.Kernel.Functions.UnregisterGUIFunction(this.InvokeId); //This is needed by FDT1.2 -> The Function doesn't overgive the Id
                        DTM.Kernel.OnApplicationClosed(this.InvokeId);
                    }
                }

                catch (Exception ex)
                {
                    // Errors while closing are reported and logged but not rethrown, so the host
                    // still gets true and the finally block still runs.
                    string errortext = Ixmetia.Common.Localization.Manager.GetResString(Config.DefaultResource + "ERR_TEXT_ERROR_ON_CLOSING_DIALOG");

                    DTM.Kernel.OnError(errortext);
                    DTM.Kernel.ErrorLogger.Error(errortext, ex);
                }

                finally
                {
                    // Runs even when release failed, so a function never stays disabled and marked
                    // opened after its dialog is gone.
                    if (mDTMFunction != null)
                    {
                        mDTMFunction.IsEnabled = true;
                        mDTMFunction.IsOpened = false;
                        DTM.Kernel.IDtmEvents.OnFunctionChanged(DTM.Kernel.Systemtag);
                    }
                }
            }

            return bResult;
        }
        #endregion

        /// <summary>
        /// Requests closing of the function.
        /// An ActiveX function is closed by the kernel, an embedded control releases itself via PrepareToReleaseDTM2.
        /// 
        /// Use CloseRequest() to close the function from everywhere.
        /// </summary>
        public void CloseRequest()
        {
            // An ActiveX function must be closed by the kernel under its invoke id; an embedded
            // control has no invoke id and releases itself.
            if (!mIsEmbeddedControl)
            {
                DTM.Kernel.CloseRequestActiveX(this.InvokeId);
            }
            else
            {
                this.PrepareToReleaseDTM2();
            }
        }
        #region Provider Methods
        /// <summary>
        /// Called when the function is initialized
        /// </summary>
        /// <param name="functionId"></param>
        protected virtual void OnInit(int functionId)
        {
        }

        /// <summary>
        /// Is called when the function is closed
        /// </summary>
        protected virtual void OnPrepareToRelease()
        {            
        }

        /// <summary>
        /// Is called if the function should be closed. 
        /// But this could be prohibited by the shown function like the frmOverview if the device needs a restart
        /// </summary>
        protected virtual bool OnDialogClosing()
        {
            return true;
        }
        #endregion

        #region UI Handling
        protected System.ComponentModel.Container components = null;

        /// <summary>
        /// Die verwendeten Ressourcen bereinigen.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if(disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// If this is not here you can't add items in the Gui-Designer
        /// </summary>
        private void InitializeComponent() 
        {
            // 
            // DTMPO
            // 
            this.Name = "DTMPO";
        }
        #endregion

        #region COM-Registrieren
        /// <summary>
        /// For PO-Support
        /// Old registering function, will be removed if PO-Support is disabled
        /// </summary>
        /// <param name="key"></param>
        [ComRegisterFunction()]
        static public void RegisterClass(string key)
        {
            // Strip off HKEY_CLASSES_ROOT\ from the passed key as
            // you don't need it
            StringBuilder sb = new StringBuilder(key);
            // The registration callback gets a key that includes the hive name, but OpenSubKey on
            // ClassesRoot expects a path relative to that hive.
            sb.Replace(@"HKEY_CLASSES_ROOT\", "");

            // Open the CLSID\{guid} key for write access
            Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sb.ToString(), true);

            // And create the 'Control' key - this allows it to show up in 
            // the ActiveX control container 
            k.CreateSubKey("Control").Close();

            // Next create the CodeBase entry - needed if not string named and GACced.
            Microsoft.Win32.RegistryKey inpSVR32 = k.OpenSubKey("InprocServer32", true);

            // If you have a local assembly not in the GAC. 
            inpSVR32.SetValue("CodeBase", Assembly.GetExecutingAssembly().CodeBase);

            inpSVR32.Close();
            // Finally close the main key
            k.Close();
        }

        /// <summary>
        /// For PO-Support
        /// Old unregistering function, will be removed if PO-Support is disabled
        /// </summary>
        /// <param name="key"></param>
        [ComUnregisterFunction()]
        static public void UnregisterClass(string key)
        {
            // Strip off HKEY_CLASSES_ROOT\ from the passed key as
            // you don't need it
            StringBuilder sb = new StringBuilder(key);
            sb.Replace(@"HKEY_CLASSES_ROOT\", "");

            // Open HKCR\CLSID\{guid} for write access
            Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sb.ToString(), true);

            // Delete the 'Control' key, but don't throw an exception if it does not exist
            k.DeleteSubKey("Control", false);

            // Next open up InprocServer32
            Microsoft.Win32.RegistryKey inpSVR32 = k.OpenSubKey("InprocServer32", true);

            //And delete the CodeBase key
            k.DeleteSubKey("CodeBase", false);

            // Finally close the main key
            k.Close();
        }

        #endregion

        /// <summary>
        /// called by windows activex container instantiating this control
        /// it replaces the initial call from the host to make the ActiveX visible
        /// </summary>
        /// <param name="val"></param>
        protected override void SetVisibleCore(bool val)
        {
            // Requests to hide are ignored, so the ActiveX container cannot make the control
            // invisible before the host shows it; only becoming visible reaches the base class.
            if (val)
                base.SetVisibleCore(val);
        }      

        /// <summary>
        /// Checks in the current GUI thread is in a valid state to call into control and marshals to the owning thread if needed
        /// </summary>
        /// <returns>
        /// True if mashalling operation was succesfully started and handled by the owner thread
        /// False if the current thread is the owner thread and can safely execute given method</returns>
        protected bool SwitchIntoGuiThread<T>(T highLevelCommand, Action<Command> delegateHandler)
            where T : Command
        {
            // BeginInvoke queues the handler on the owning thread and returns at once, so a true
            // result means the command was posted, not that it has run.
            if (InvokeRequired)
            {
                //Marshall event to guiThread if needed
                BeginInvoke(delegateHandler, highLevelCommand);
                return true;
            }

            return false;
        }

        #region IDtmPo implementation
        bool IDtmPo.CloseDtmFunction()
        {
            // The flag is cleared before closing, so PrepareToReleaseExecuted afterwards tells
            // whether this close request actually reached PrepareToRelease.
            mPrepareToReleaseExecuted = false;
            CloseRequest();

            return true;
        }

        /// <summary>
        /// Gets the id of the function. PO DTM does not have one.
        /// </summary>
        int IDtmPo.FunctionId
        {
            get 
            {
                // Throws when no function was resolved, which is the normal case for embedded
                // controls set up with -1.
                if (null != mDTMFunction)
                    return mDTMFunction.FunctionId;
                else
                    throw new Exception("DtmPo should contain a function Id.");
                
            }
        }
        bool IDtmPo.PrepareToReleaseExecuted
        {
            get
            {
              return mPrepareToReleaseExecuted;
            }
        }

        public virtual void Activate()
        {
        }

        public virtual void Deactivate()
        {
        }

        public virtual bool IsActive
        {
            get;
            private set;
        }
        #endregion

    }
}
