using System;
using Ixmetia.DTMKit.XML;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Configuration;
using Ixmetia.DTMKit.Util;
using Ixmetia.IDTMKit;


namespace Ixmetia.DTMKit.Engine
{
    /// <summary>
    /// Class for parameter access.
    /// </summary>
    public class Parameters : Handler
    {
        #region Membervariablen

        // Die Datensatzseigenschaften
        private DataSetState mDSState;
        // Zähler für LockDataset
        private int mLockCount = 0;
        //FD-332
        private bool mDataSetLocked = false;

        private StorageState mSTState;

        Protector mProtect = new Protector();

        #endregion

        #region Konstruktor / Destruktor

        /// <summary>
        /// Konstruktor
        /// </summary>
        public Parameters(DTMBObase bo)
            : base(bo)
        {
            // Initialize DataSet state with valid modified state, since we are sure, that the parameters
            // have changed when DTM instance is just created
            mDSState = DataSetState.ValidModified;
            // This is probably never used and seems to be deprecated.
            mSTState = StorageState.Transient;
        }

        #endregion

        /// <summary>
        /// Diese Funktion wird nach Aenderungen der Parameter gerufen.
        /// </summary>
        /// <param name="name">Systemtag</param>
        public void OnParametersChanged(string name)
        {
            // Failures while notifying the host are swallowed, so a broken container connection
            // never aborts a save.
            try
            {
                Jigfdt.Fdt100.IDtmEvents tmpEv = BO.Kernel.IDtmEvents;
                // Before the environment has been set there is no container, and no event is sent.
                if (tmpEv != null)
                {
                    tmpEv.OnParameterChanged(BO.Kernel.Systemtag, name);
                }

            }
            catch (Exception)
            {
                return;
            }

        }

        public virtual string OnExportedVariables()
        {
            return "";
        }

        public virtual void OnLockDataSet(string userName)
        {
        }

        public virtual bool OnUnlockDataSet(string userName)
        {
            return true;
        }

        #region Get / Set Parameter

        public virtual string GetParameters(string path)
        {
            //Hier Getparameters mit der alten Enginemethode überschreiben
            XMLParameters getParams = new XMLParameters(this.BO.Kernel.XMLManager);
            return getParams.ToXML(this.BO.Kernel, this);
        }
     
        public virtual bool SetParameters(string path, string xmldoc)
        {
            // The override hook only runs while the data set is held. If the lock fails, nothing
            // is written and the caller gets false.
            if (!this.LockDataSet())
            {
                return false;
            }
            bool result;
            try
            {
                result = OnSetParametersLocked(path, xmldoc);
            }
            catch
            {
                this.UnlockDataSet();
                throw;
            }
            // An unlock that returns false reports failure even when OnSetParametersLocked
            // succeeded. Its result is discarded in that case.
            if (!this.UnlockDataSet())
            {
                return false;
            }
            return result;
        }

        protected virtual bool OnSetParametersLocked(string path, string xmldoc)
        {
            return true;
        }

        #endregion

        #region Prepare to release

        public virtual bool PrepareToReleaseCommunication()
        {
            return true;
        }
        #endregion

        public virtual bool UploadRequest(string invokeId,string paramPath)
        {
            return false;
        }

        public virtual bool DownloadRequest(string invokeId, string paramPath)
        {
            return false;
        }

        public virtual bool CancelAction(string invokeId)
        {
            return false;
        }

        
        #region Datasetmanagment

        /// <summary>
        /// Liefert bzw. erstellt die Datensetteigenschaft.
        /// </summary>
        public DataSetState DataSetState
        {
            get
            {
                return mDSState;
            }
            set
            {
                mDSState = value;
            }
        }

        /// <summary>
        /// Speicherzustand des Datensatzes
        /// </summary>
        public StorageState StorageState
        {
            get
            {
                return mSTState;
            }
            set
            {
                mSTState = value;
            }
        }

        #endregion

        #region Needed for discription.


        public override bool OnSetDevice(DTMDeviceType _devicetype)
        {
            return true;
        }

        #endregion

        #region GUI Styled Functions

        public virtual string Serialize()
        {
            return "";
        }

        public virtual void DeSerialize(string _parms)
        {
        }

        #endregion

        #region Datenänderungsmeldung

        /// <summary>
        /// Kernelfunction
        /// </summary>
        internal virtual void OnSave()
        {
            // Saving turns a freshly created or modified data set back to Default. Any other state
            // is left as it is.
            if (this.BO.Kernel.Configuration.Parameters.DataSetState == DataSetState.ValidModified)
            {
                this.BO.Kernel.Configuration.Parameters.DataSetState = DataSetState.Default;
            }

            // The hook's XML is passed on as the name argument of the host's parameter-changed
            // event. The default is "<FDT/>".
            string cont = OnParameterChanged();
            // FDT Frame 194 | Part 32 (FDT) , Table 1114 – Interface IFdtDTMEvents

            OnParametersChanged(cont);
        }


        protected virtual string OnParameterChanged()
        {
            return "<FDT/>";
        }

        #region SaveRequest

        public void SaveRequest()
        {
            // FDT Frame 194 (Config FDT) | Part 32 (FDT), Table 1108 – Interface IFdtContainer
            BO.Kernel.IFdtContainer.SaveRequest(BO.Kernel.Systemtag);
        }

        #endregion

        #region LockDataSet

        /// <summary>
        /// returns true if the dataSet could be locked
        /// </summary>
        /// <returns></returns>
        public bool LockDataSet()
        {
            // The counter and flag are only changed inside this protected block, so concurrent
            // lock and unlock calls cannot interleave their read-modify-write steps.
            using (mProtect.Protect)
            {
                // The count is raised before the host is asked. This keeps nested callers
                // balanced: each LockDataSet that returns true must be paired with one
                // UnlockDataSet.
                mLockCount++;

                // When already locked, the nested call only counts a level and does not call the
                // host again.
                if (DataSetLocked)
                {
                    return true;
                }
                // The host decides whether the lock is granted; the result becomes the local flag.
                mDataSetLocked = BO.Kernel.IFdtContainer.LockDataSet(BO.Kernel.Systemtag);
                if (!mDataSetLocked)
                {
                    // If the host refuses the lock, the counter is cleared. A failed attempt then
                    // leaves no pending level that a later unlock would have to consume.
                    mLockCount = 0;
                }
                return mDataSetLocked;
            }
        }
        #endregion

        #region UnlockDataSet

        /// <summary>
        /// returns true if dataSet could be unlocked
        /// </summary>
        /// <returns></returns>
        public bool UnlockDataSet()
        {
            // This is a plain nested unlock; it releases one lock level only.
            return UnlockDataSet(false);
        }

        /// <summary>
        /// If force is set to true, the data set unlocked and the lock count is reset (no matter
        /// how often the data set was locked before)
        /// </summary>
        /// <param name="force"></param>
        /// <returns></returns>
        public bool UnlockDataSet(bool force)
        {
            // The same protector as LockDataSet guards this block, so a lock and an unlock can
            // never run the counter update at the same time.
            using (mProtect.Protect)
            {

                // Unlocking a set that is not locked is rejected and leaves the counter alone. So
                // surplus unlock calls cannot drive the count negative from an unlocked state.
                if (!DataSetLocked)
                {
                    return false;
                }
                // The lock count is decremented on every call, but the host is asked to unlock
                // only when the count reaches zero or force is set. Lock, lock, unlock leaves the
                // count at 1 and the set still locked. A second unlock takes it to 0 and releases
                // the set. If the host refuses, the flag stays set while the count may already be
                // at or below zero.
                if ((--mLockCount <= 0 || force) && BO.Kernel.IFdtContainer.UnlockDataSet(BO.Kernel.Systemtag))
                {
                    mLockCount = 0;
                    mDataSetLocked = false;
                }
                // True here means only that the set was locked on entry, not that the host
                // released it. Callers must check DataSetLocked to learn whether the set is still
                // held.
                return true;
            }
        }
        #endregion

        #region LockDataSet flag

        public bool DataSetLocked
        {
            get
            {
                return mDataSetLocked;
            }
        }
        #endregion


        #endregion

    }
}
