namespace Ixmetia.DTMKit.Controls
{
    using Parameters = Ixmetia.DTMKit.DeviceDescription.Parameters;
    using System;
    using System.Collections;
    using System.Collections.Generic;

    using Ixmetia.DTMKit.Controls.Parameter;
    using Ixmetia.DTMKit.DeviceDescription;
    using Ixmetia.DTMKit.Engine;
    using Ixmetia.DTMKit.FDT;
    using Ixmetia.DTMKit.Util;

    /// <summary>
    /// UI Helper
    /// </summary>
    public class GUIHelper : IDtm2Component
    {
        /// <summary>
        /// Die UUId des Angeformderten Downloads.
        /// </summary>
        private string mDownloadGuid = string.Empty;

        /// <summary>
        /// Die geladenen Parameter vom letzten Download.
        /// </summary>
        private ParameterDataSet mDownloadedDataSet;

        /// <summary>
        /// DTM Manager.
        /// </summary>
        private Manager mManager;

        /// <summary>
        /// Die ID des angeforderten zyklischen Upload.
        /// </summary>
        private string mCylicylUploadGuid = string.Empty;

        /// <summary>
        /// UUID des Users.
        /// </summary>
        private string mUploadGuid = string.Empty;
        /// <summary>
        /// Holds at most one id each for a user upload, a cyclic upload and a download; an empty
        /// string means none of that kind is running.
        /// </summary>
        private string mParent = string.Empty;
        private Protector mProtector = new Protector();
        private OnlineManager mOnlineManager;
        private DTMBObase mBO;

        #region Construction and destruction
        /// <summary>
		/// Default- Constructor
		/// </summary>
        public GUIHelper(DTMBObase bo, string parent)
        {
            this.mParent = parent;
            this.mBO = bo;

            Childs = new List<IDtm2Component>();
            Parameters parameters = bo.Kernel.Parameters as Parameters;
            this.mManager = parameters.Manager;
            if (parameters.OnlineManager != null)
            {
                this.mOnlineManager = parameters.OnlineManager;
                // Both handlers listen to the same event; each compares e.Uuid with its stored
                // ids, and a matching download id is left to the download handler.
                this.mOnlineManager.UpDownloadFinishedEvent += this.OnUploadFinishedEventHandler;
                this.mOnlineManager.UpDownloadFinishedEvent += this.OnDownloadFinishedEventHandler;
            }

            // Subscribed for the lifetime of this helper; PrepareToRelease removes it again so the
            // kernel no longer holds this instance.
            this.mBO.Kernel.DTMStateChanged += this.DTMStateChangedEventhandler;
        }

        /// <summary>
        /// Only if a new upload/download is allowed.
        /// A new up/download must be allowed if the state changed to online or going offline.
        /// </summary>
        /// <param name="newState">bo.Kernel.State</param>
        private void DTMStateChangedEventhandler(DTMState newState)
        {
            using (mProtector.Protect)
            {            
                if(this.mBO.Kernel.IFdtCommunication != null)
                {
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
                        case DTMState.Online:
                        case DTMState.GoingOffline:
                            // On reaching online or going offline the stored ids are dropped, so
                            // the next upload or download is never blocked by an id from an
                            // earlier session.
                            DeleteUuids();
                            break;
                        case DTMState.Destroyed:
                            break;
                        case DTMState.Zombie:
                            break;
                        default:
                            throw new ArgumentOutOfRangeException("newState");
                    }
                }
            }
        }

        private void DeleteUuids()
        {
            using (mProtector.Protect)
            {
                mUploadGuid = string.Empty;
                mDownloadGuid = string.Empty;
                mCylicylUploadGuid = string.Empty;
            }
        }

        /// <summary>
        /// Switch between Save (Offline) and Download (Online)
        /// </summary>
        /// <param name="editDataSet"></param>
        public void TransmitChanges(ParameterDataSet editDataSet)
        {
            if (editDataSet.Parent.IsOnlineData)
            {
                // Online data only sends the modified parameters; offline data is copied into its
                // parent set without a device transfer.
                Download(editDataSet, true);
            }
            else
            {
                Save(editDataSet, false);
            }
        }

        /// <summary>
        /// download
        /// </summary>
        public void Download(ParameterDataSet dataSet, bool downloadOnlyModifiedParameters)
        {
            using (mProtector.Protect)
            {
                dataSet.Check();
                this.mDownloadedDataSet = dataSet;

                // The id is stored before the call starts, so a finished event raised during the
                // call can already match it.
                this.mDownloadGuid = Guid.NewGuid().ToString();

                // When all parameters are sent a progress window is shown; when only modified ones
                // are sent the transfer runs without one.
                bool isDownload = !downloadOnlyModifiedParameters
                                   ? mOnlineManager.DownloadWithProgressWindow(this.mManager, this.mDownloadGuid, "/FDT", dataSet, downloadOnlyModifiedParameters, true, true)
                                   : mOnlineManager.Download(this.mManager, mDownloadGuid, "/FDT", dataSet, downloadOnlyModifiedParameters, true, true);

                if (!isDownload)
                {
                    // A download that did not start clears its id, so it does not appear to be
                    // running.
                    ClearUuid(mDownloadGuid);
                }
            }
        }

        /// <summary>
        /// Save
        /// </summary>
        private void Save(ParameterDataSet dataSet, bool saveAll)
        {
            // Offline save = copy all the edited parameters into actual DataSet
            bool saveDone = dataSet.Save(dataSet.Parent, saveAll);
            // The configuration state changes only if the save succeeded; the parent is checked to
            // choose between valid and invalid modified.
            DataSetState(dataSet.Parent, saveDone);
        }

        private void DataSetState(ParameterDataSet dataSet, bool saveDone)
        {
            bool valid = dataSet.Check();

            if (saveDone)
            {
                if (valid)
                {
                    this.mBO.Kernel.Configuration.Parameters.DataSetState = Ixmetia.DTMKit.FDT.DataSetState.ValidModified;
                }
                else
                {
                    this.mBO.Kernel.Configuration.Parameters.DataSetState = Ixmetia.DTMKit.FDT.DataSetState.InvalidModified;
                }
            }
        }

        /// <summary>
        /// Gets whole list of parameters from DD and uploads it.
        /// </summary>
        /// <param name="dataSet">if action is successful the DataSet will be filled with new values</param>
        /// <returns></returns>
        public string UploadAllParameters(ParameterDataSet dataSet)
        {
            return UploadCustomParameterList(mManager.Views.AllParameters, dataSet, System.Guid.NewGuid().ToString(), true, true, false);
        }

        public string UploadCustomParameterList(ArrayList uploadParametersList, ParameterDataSet dataSet, string newUploadUuid, bool showProgressBar, bool showProgressWindow, bool isCyclicalUpload)
        {
            return Upload(uploadParametersList, dataSet, newUploadUuid, showProgressBar, showProgressWindow, isCyclicalUpload);
        }

        /// <summary>
        /// Uploads the submited parameters
        /// </summary>
        /// <param name="uploadParams"></param>
        /// <param name="dataSet"></param>
        /// <param name="newUploadUuid">if has is an upload it will not be overwirten</param>
        /// <returns></returns>
        private string Upload(ArrayList uploadParams, ParameterDataSet dataSet, string newUploadUuid, bool showProgressBar, bool showProgressWindow, bool isCyclicalUpload)
        {
            using (mProtector.Protect)
            {
                string uploadUuid = string.Empty;

                // Outside the Online state nothing is started and an empty string is returned.
                if (this.mBO.Kernel.State == DTMState.Online)
                {
                    uploadUuid = newUploadUuid;

                    if (isCyclicalUpload)
                    {
                        // A running user upload wins over a cyclic one: the cyclic request gets
                        // the user id back instead of starting.
                        if (IsUserUploadActive())
                        {
                            return mUploadGuid;
                        }

                        // Only one cyclic upload runs at a time; a repeated request gets the id of
                        // the running one.
                        if (IsCyclicalUploadActive())
                        {
                            return mCylicylUploadGuid;
                        }

                        this.mCylicylUploadGuid = uploadUuid;
                    }
                    else
                    {
                        // While a user upload is running a new one is not started; the caller gets
                        // the running id rather than newUploadUuid.
                        if (IsUserUploadActive())
                        {
                            return mUploadGuid;
                        }

                        this.mUploadGuid = uploadUuid;
                    }

                    Parameters parameters = this.mBO.Kernel.Parameters as Parameters;
                    object uploadResult = showProgressWindow
                                              ? parameters.OnlineManager.UploadWithProgressWindow(uploadUuid, uploadParams, dataSet, showProgressBar, isCyclicalUpload)
                                              : parameters.OnlineManager.Upload(uploadUuid, uploadParams, dataSet, showProgressBar, isCyclicalUpload);

                    // A null result means the upload did not start; its id is cleared and an empty
                    // string tells the caller so.
                    if (uploadResult == null)
                    {
                        ClearUuid(uploadUuid);
                        uploadUuid = string.Empty;
                    }
                }

                return uploadUuid;
            }
        }

        #region Internal


        /// <summary>
        /// Ist ein zyklischer Upload aktiv?
        /// </summary>
        /// <returns></returns>
        private bool IsCyclicalUploadActive()
        {
            return mCylicylUploadGuid.Length > 0;
        }

        /// <summary>
        /// Ist ein User Upload aktiv?
        /// </summary>
        /// <returns></returns>
        private bool IsUserUploadActive()
        {
            return mUploadGuid.Length > 0;
        }

        /// <summary>
        /// Clears every stored id equal to uuid, so one call handles uploads and downloads alike;
        /// non-matching ids stay.
        /// </summary>
        private void ClearUuid(string uuid)
        {
            if (mUploadGuid.Equals(uuid))
            {
                this.mUploadGuid = string.Empty;
            }

            if (mCylicylUploadGuid.Equals(uuid))
            {
                this.mCylicylUploadGuid = string.Empty;
            }

            if (mDownloadGuid.Equals(uuid))
            {
                this.mDownloadGuid = string.Empty;
            }
        }

        /// <summary>
        /// Behanldung der Upload Antwort
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnUploadFinishedEventHandler(object sender, UpDownloadFinishedEventArgs e)
        {
            using (mProtector.Protect)
            {
                if (!mDownloadGuid.Equals(e.Uuid))
                {
                    ClearUuid(e.Uuid);
                }
            }
        }

        private void OnDownloadFinishedEventHandler(object sender, UpDownloadFinishedEventArgs e)
        {
            using (mProtector.Protect)
            {
                // Only the download started by this helper is acted on; downloads with other ids
                // are ignored.
                if (mDownloadGuid.Equals(e.Uuid))
                {
                    this.mDownloadGuid = string.Empty;

                    if (this.mDownloadedDataSet != null)
                    {
                        // After the device accepted the values, the edited set is copied into its
                        // parent so offline data matches the device.
                        this.mDownloadedDataSet.Save(this.mDownloadedDataSet.Parent, false);
                        this.mDownloadedDataSet = null;
                    }
                }
            }
        }
        #endregion

        #endregion

        /// <summary>
        /// prepares for release
        /// </summary>
        public void PrepareToRelease()
        {
            if (this.mOnlineManager != null)
            {
                this.mOnlineManager.UpDownloadFinishedEvent -= this.OnUploadFinishedEventHandler;
                this.mOnlineManager.UpDownloadFinishedEvent -= this.OnDownloadFinishedEventHandler;
            }
            if (this.mBO != null && this.mBO.Kernel != null)
            {
                this.mBO.Kernel.DTMStateChanged -= this.DTMStateChangedEventhandler;
            }
        }

        /// <summary>
        /// Downloads the Parameters and sets them from a modified DataSet.
        /// The node paramter in the configuartion was vendor implemented.
        /// </summary>
        /// <param name="downloadParameters">List of parameters to set on the bios.</param>
        /// <param name="dataSet">the DataSet with the modified values.</param>
        /// <returns></returns>
        public string Download(ArrayList downloadParameters, ParameterDataSet dataSet)
        {
            string downloadUuid = string.Empty;

            // An empty list starts nothing and returns an empty string.
            if (downloadParameters.Count > 0)
            {
                downloadUuid = System.Guid.NewGuid().ToString();
                // Unlike the other Download, this one runs without mProtector and does not call
                // dataSet.Check first.
                this.mDownloadGuid = downloadUuid;

                if (!(mBO.Kernel.Parameters as Parameters).OnlineManager.Download(mDownloadGuid, downloadParameters, dataSet, true, true, true, false))
                {
                    ClearUuid(downloadUuid);
                    downloadUuid = string.Empty;
                }
            }
            return downloadUuid;
        }

        /// <summary>
        /// Downloads the Parameters and sets them from a modified DataSet.
        /// </summary>
        /// <param name="paramList">List of parameters to set on the bios.</param>
        private void Download(ArrayList paramList)
        {
        }

        #region IDtm2Component Members

        /// <summary>
        /// not used !
        /// </summary>
        /// <param name="dataSet"></param>
        /// <param name="bo"></param>
        public void InitDtm2(IParameterDataSetBase dataSet, DTMBObase bo)
        {
        }

        /// <summary>
        /// not used
        /// </summary>
        /// <param name="isOnline"></param>
        public void OnlineStateChanged(bool isOnline)
        {
        }

        /// <summary>
        /// not used
        /// </summary>
        /// <returns></returns>
        public void PrepareToReleaseDTM2()
        {
            // Both release paths end in the same unsubscribing.
            PrepareToRelease();
        }

        /// <summary>
        /// not used
        /// </summary>
        public List<IDtm2Component> Childs
        {
            // Always an empty list created in the constructor; callers may add to it but cannot
            // replace it.
            get; 
            private set;
        }

        #endregion
    }
}
