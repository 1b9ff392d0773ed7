/*
 * Holds the state shared by parameter dialogs. Init looks up the function by id, takes an edit
 * data set from the instance data set, and chooses the views. For direct device access it also
 * subscribes to up/download completion, starts a first upload and may start a periodic timer.
 * Uploads and downloads go through GUIHelper. The id of a pending upload is kept in mUploadUUid
 * and cleared when the matching finished event arrives or the connection state changes. State
 * changes, timer ticks, uploads, the finished event and release all run inside mProtector.Protect.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Ixmetia.Common;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Util;
using Message = System.Windows.Forms.Message;


namespace Ixmetia.DTMKit.Controls.DTMActiveX
{
    using Parameter = Ixmetia.DTMKit.DeviceDescription.Parameter;
    using String = System.String;
    using Parameters = Ixmetia.DTMKit.DeviceDescription.Parameters;
    /// <summary>
    /// Baseclass for all dtm parameter control which are supported by this class
    /// </summary>
    public abstract class ParameterUIBase : System.Windows.Forms.UserControl, IDtm2Component
    {
        /// <summary>
        /// Keeps Dispose from disposing the components container twice.
        /// </summary>
        private bool mIsAlreadyDisposed = false;
        protected DTMPO mPO;
        protected DTMBObase mBO;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        protected System.ComponentModel.Container components;
        /// <summary>
        /// Null when the function is not a ParameterDisplayFunction. In that case no periodic
        /// update is set up and the manager's views are used.
        /// </summary>
        public ParameterDisplayFunction mParamFunc;
        public ParameterDataSet mEditDataSet;
        protected Engine.Function mDTMFunction;
        protected Parameters mParameters;
        protected OnlineManager mOnlineManager;
        protected ParameterViews mViews;
        /// <summary>
        /// Created only when the function requests periodic update. mDueTimeTS keeps its period so
        /// the Online state can restart it.
        /// </summary>
        protected System.Threading.Timer mTimer;
        protected TimeSpan mDueTimeTS;

        /// <summary>
        /// Updated to the start time of each upload.
        /// </summary>
        protected DateTime mTimeValue = DateTime.Now;
        private Protector mProtector = new Protector();
        /// <summary>
        /// Id returned by the current upload; empty when none is pending.
        /// </summary>
        protected string mUploadUUid = "";
        /// <summary>
        /// Id returned by the last Download call.
        /// </summary>
        private string mDownloadGuid = "";

        #region Declarations - refresh of uft32 controls

        // declaration to refresh of utf 32 controls
        private const int WM_PRINTCLIENT = 792; //refrence to create DC for the Window
        private const int WM_PAINT = 15;
        private const int WM_ACTIVATE = 6;
        [DllImport("user32.dll", CharSet = CharSet.Auto)]

        private static extern IntPtr SendMessage(IntPtr hWnd, Int32 msg, IntPtr wParam, IntPtr lParam);

        #endregion
        
        /// <summary>
        /// For this function id the first upload waits until the parent form is shown.
        /// </summary>
        private const int ONLINE_CONFIGURATION_FUNCTION_ID = 11;

        private GUIHelper mGuiHelper;


        #region Designer

        public ParameterUIBase(DTMPO po)
        {
            // mPO is set before InitializeComponent. Init must be called afterwards, before any
            // upload, download or release.
            mPO = po;
            InitializeComponent();
        }

        /// <summary>
        /// This method will be called from AX action interface adviser. It initializes teh control witn the current dtm state infos.
        /// </summary>
        public virtual void Init(DTMBObase bo,
            int functionId)
        {
            mBO = bo;
            // Subscribes to kernel state changes, which PrepareToReleaseInternal removes again.
            mBO.Kernel.DTMStateChanged += DTMStateChangedEventhandler;
            mDTMFunction = mBO.Kernel.Configuration.Functions.List.Get(functionId);
            mParamFunc = mDTMFunction as ParameterDisplayFunction;
            mParameters = mBO.Kernel.Configuration.Parameters as Parameters;
            mGuiHelper = new GUIHelper(mBO, GetType().Name);
            // With direct device access the function keeps one GetCopy of the instance data set
            // and the dialog edits a second GetCopy made from it. Otherwise the function and the
            // dialog share the same copy.
            if (mDTMFunction != null &&
                mDTMFunction.DirectDeviceAccess)
            {
                ParameterDataSet dataSet = mParameters.Manager.InstanceDataSet.GetCopy(!mDTMFunction.DirectDeviceAccess,
                    mDTMFunction.DirectDeviceAccess);
                mDTMFunction.DataSet = dataSet;
                mEditDataSet = dataSet.GetCopy(true, true);
            }
            else
            {
                mEditDataSet =
                    mParameters.Manager.InstanceDataSet.
                        GetCopy(!mDTMFunction.DirectDeviceAccess, mDTMFunction.DirectDeviceAccess);
                if (mDTMFunction != null)
                {
                    mDTMFunction.DataSet = mEditDataSet;
                }
            }

            // Views come from the display function. If there is none, or its Views is null, the
            // manager's views are used.
            if (mParamFunc != null)
            {
                mViews = mParamFunc.Views;
            }

            if (mViews == null)
            {
                mViews = mParameters.Manager.Views;
            }

            mEditDataSet.Check();


            // Direct device access: subscribes to finished events and marks the edit data set as
            // device sourced. For function id 11 the upload waits for ParentForm.Shown; if there
            // is no parent form yet, an error is reported and no upload happens. Other ids upload
            // at once on the calling thread.
            if (mDTMFunction.DirectDeviceAccess)
            {
                mOnlineManager = (mBO.Kernel.Parameters as Parameters).OnlineManager;
                mOnlineManager.UpDownloadFinishedEvent += UpDownloadFinishedEventHandler;
                mEditDataSet.DataSourceState = DataSourceState.Device;

                if (functionId == ONLINE_CONFIGURATION_FUNCTION_ID)
                {
                    //init start upload at the time the dialog is shown
                    if (ParentForm != null)
                    {
                        ParentForm.Shown += OnOnlineConfigurationControl_Shown;
                    }
                    else
                    {
                        mBO.Kernel.OnError("Error on load online parametrisation control, no upload will be done!");
                    }
                }
                else
                {
                    if (functionId != ONLINE_CONFIGURATION_FUNCTION_ID)
                        Upload(false);
                }

                // Periodic update starts the timer; otherwise the overridable hook runs.
                if (mParamFunc != null &&
                    mParamFunc.PeriodicUpdate)
                {
                    SetupCyclicalUploadTimer(mParamFunc.UpdateTime);

                }
                else
                {
                    SetupCustomCyclicalParameterUpload();
                }
            }
        }

        /// <summary>
        /// Empty hook that subclasses can override to schedule their own cyclic uploads.
        /// </summary>
        protected virtual void SetupCustomCyclicalParameterUpload()
        {

        }

        /// <summary>
        /// The first tick comes after one full period, then one per period. Fractional milliseconds
        /// are truncated. For example, an UpdateTime of 2.5 s gives 2500 ms for both values. Ticks
        /// run on a thread-pool thread, not the UI thread.
        /// </summary>
        protected virtual void SetupCyclicalUploadTimer(TimeSpan updateTime)
        {
            mDueTimeTS = updateTime;
            var dueTime = mDueTimeTS.TotalMilliseconds;
            var period = mDueTimeTS.TotalMilliseconds;
            mTimer = new System.Threading.Timer(OnTimer, null, (long)dueTime, (long)period);
        }



        /// <summary>
        /// Designer initializer
        /// </summary>
        private void InitializeComponent()
        {

            this.Name = "ParameterUIBase";
            this.Size = new System.Drawing.Size(528, 240);
        }




        /// <summary>
        /// Deep refresh of all sub controls of the passed one
        /// </summary>
        /// <param name="c"></param>
        /// <param name="m"></param>
        private void RefreshSubControls(Control c, Message m)
        {
            // Makes c and every descendant visible, depth first; m is passed down unchanged.
            c.Visible = true;
            foreach (Control o in c.Controls)
            {
                o.Visible = true;

                RefreshSubControls(o, m);
            }
        }
        
        /// <summary>
        /// Downloads all visible paramters in the parameter view to the device.
        /// Calls Download method in guihelper.
        /// </summary>
        protected void Download()
        {
            // Sends every parameter of the current views from the edit data set and keeps the id
            // GUIHelper returns.
            mDownloadGuid = mGuiHelper.Download(mViews.AllParameters, mEditDataSet);
        }

        protected virtual void DTMStateChangedEventhandler(DTMState newState)
        {
            using (mProtector.Protect)
            {
                // State changes are handled only while the kernel has a communication interface.
                if (mBO.Kernel.IFdtCommunication != null)
                {
                    //because almost every connection handling is done by a dtm sw-architecture the parameter dialoges
                    //just have to handle offline (edit model) and online (direct access to field devices).
                    switch (newState)
                    {
                        case DTMState.Undefined:

                            break;
                        case DTMState.Up:

                            break;
                        case DTMState.NewCreated:

                            break;
                        case DTMState.ExistingCreated:

                            break;
                        case DTMState.NewEnabled:

                            break;
                        case DTMState.Running:

                            break;
                        case DTMState.Configured:

                            break;
                        case DTMState.CommunicationSet:

                            break;
                        case DTMState.GoingOnline:

                            break;
                        case DTMState.Destroyed:

                            break;
                        case DTMState.Zombie:

                            break;
                        // Online: clears the pending id and uploads synchronously on the event's
                        // thread. It then restarts the timer immediately with its stored period.
                        case DTMState.Online:
                            if (mDTMFunction.DataSet.IsOnlineData)
                            {
                                DeleteUuids();

                                Upload(false);
                                if (mTimer != null)
                                {
                                    mTimer.Change(0, (long)mDueTimeTS.TotalMilliseconds);
                                }
                            }
                            break;

                        // Going offline: a due time and period of -1 stop the timer, and the
                        // pending id is dropped.
                        case DTMState.GoingOffline:
                            if (mTimer != null)
                            {
                                mTimer.Change(-1, -1);
                            }

                            DeleteUuids();
                            break;

                        // The states listed above are ignored; any other value throws
                        // ArgumentOutOfRangeException.
                        default:
                            throw new ArgumentOutOfRangeException(nameof(newState));
                    }

                }
            }
        }

        protected void DeleteUuids()
        {
            // Forgets the pending upload, so a later finished event for it no longer matches.
            mUploadUUid = string.Empty;
        }

        /// <summary>
        /// The object parameter matches ParameterizedThreadStart so DoUpload can use it as a thread
        /// start. It must be a bool, or the cast throws. This overload shows both progress bar and
        /// progress window.
        /// </summary>
        protected virtual void Upload(object isCyclicalUpload)
        {
            Upload(mViews.AllParameters, true, true, (bool)isCyclicalUpload);
        }


        protected void DoUpload()
        {
            // Runs a non-cyclical upload on a new thread.
            var t = new Thread(Upload);
            t.Start(false);
        }

        protected void Upload(ArrayList uploadParams, bool showProgressBar, bool isCyclicalUpload)
        {
            // Same as the full overload, without a progress window.
            Upload(uploadParams, showProgressBar, false, isCyclicalUpload);
        }

        /// <summary>
        /// Uploads a passed paramteter list. A Guid as parameter is given to uniquely identify the parameters upload action
        /// </summary>
        /// <param name="uploadParams"></param>
        /// <param name="showProgressBar"></param>
        private void Upload(ArrayList uploadParams, bool showProgressBar, bool showProgressWindow, bool isCyclicalUpload)
        {
            using (mProtector.Protect)
            {
                // Records the start time. A fresh Guid is passed for each call, and the id
                // GUIHelper returns becomes the pending upload id.
                mTimeValue = DateTime.Now;

                //start upload action returns a guid by which each action can uniquely identified
                mUploadUUid = mGuiHelper.UploadCustomParameterList(uploadParams, mEditDataSet.Parent, Guid.NewGuid().ToString(), showProgressBar, showProgressWindow, isCyclicalUpload);

                if (String.IsNullOrEmpty(mUploadUUid))
                {
                    ClearUuid(mUploadUUid);
                }
            }
        }


        /// <summary>
        /// marks all parameter in the edit data set as unmodified
        /// </summary>
        protected void Unmodified()
        {
            // Resets the Modified flag only for writable parameters that have a value in the edit
            // data set; read-only parameters and missing values are skipped.
            foreach (Parameter p in mViews.AllParameters)
            {
                if (!p.ReadOnly)
                {
                    ParameterValue node = mEditDataSet.Read(p);
                    if (node != null)
                        node.Modified = false;
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Same single-dispose guard as in the derived class.
            if(!mIsAlreadyDisposed)
            {
                if( disposing )
                {
                    if(components != null)
                    {
                        components.Dispose();
                    }
                }
            }
            mIsAlreadyDisposed = true;

            base.Dispose( disposing );
        }

        /// <summary>
        /// Start upload when dialog is shown first time. Unsubscribed at first upload.
        /// </summary>
        private void OnOnlineConfigurationControl_Shown(object sender, EventArgs e)
        {
            // Unsubscribes first, so later Shown events start no further upload. Refresh paints
            // the control before the upload starts on its worker thread.
            ParentForm.Shown -= OnOnlineConfigurationControl_Shown;
            Refresh();
            DoUpload();
        }

        protected void OnTimer(Object stateInfo)
        {
            using (mProtector.Protect)
            {
                // PrepareToReleaseInternal nulls mTimer inside the same protector, so a tick that
                // arrives after release does nothing.
                if (mTimer != null)
                {
                    UploadCyclicalParameters();
                }
            }
        }


        protected virtual void UploadCyclicalParameters()
        {
            // Cyclic uploads show no progress bar and are flagged as cyclical.
            Upload(mViews.AllParameters, false, true);
        }



        #endregion Designer

        #region InitDTM2
        public virtual void InitDtm2(IParameterDataSetBase dtm2DataSet, DTMBObase bo)
        {
            // Always throws; callers must use Init.
            throw new NotImplementedException(
                "Not implemented because in DTM3 GUI with new device description we do not use any dialog based on this class. Only Comm DTM use this class and old Init method.");
        }

        public virtual void PrepareToRelease()
        {
            PrepareToReleaseInternal();
        }


        public virtual void PrepareToReleaseDTM2()
        {
            PrepareToReleaseInternal();
        }

        /// <summary>
        /// Reading Childs always throws NotImplementedException.
        /// </summary>
        public List<IDtm2Component> Childs => throw new NotImplementedException();

        private void PrepareToReleaseInternal()
        {
            using (mProtector.Protect)
            {
                // Unsubscribes from state changes. With online data it also detaches from the
                // finished event of the kernel's online manager.
                mBO.Kernel.DTMStateChanged -= DTMStateChangedEventhandler;
                if (mEditDataSet.IsOnlineData)
                {
                    var onlineManager = mBO.Kernel.Parameters as Parameters;
                    onlineManager.OnlineManager.UpDownloadFinishedEvent -= UpDownloadFinishedEventHandler;
                }

                // The timer is disposed and set to null, so OnTimer skips any callback still
                // arriving.
                if (mTimer != null)
                {
                    mTimer.Dispose();
                    mTimer = null;
                }
                if (mGuiHelper != null)
                {
                    mGuiHelper.PrepareToRelease();
                }
            }
        }

        protected virtual void UpDownloadFinishedEventHandler(object sender, UpDownloadFinishedEventArgs e)
        {
            using (mProtector.Protect)
            {
                // Clears the pending id only if the finished event belongs to it.
                ClearUuid(e.Uuid);
            }
        }
        private void ClearUuid(string uuid)
        {
            // Compares with the current pending id. For example, with "a" pending, an event for
            // "b" leaves it unchanged.
            if (mUploadUUid.Equals(uuid)) mUploadUUid = "";
        }

        /// <summary>
        /// Empty hook that subclasses can override to react to online state changes.
        /// </summary>
        public virtual void OnlineStateChanged(bool isOnline)
        {

        }



        #endregion
    }
}
