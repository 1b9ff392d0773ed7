/*
 * Holds per-device settings given at construction: two integer values, clock availability, auto
 * scaling, offline and online dependency comparison flags, and an encryption switch. Only the two
 * comparison flags and EncryptionActivated can change after construction.
 */
namespace Ixmetia.DTMKit.Configuration
{
    public class ParameterSettings
    {
        /// <summary>
        /// Leaves the field initializers in force: ResetAfterChangeVal is 20, ClockAvailability is
        /// true, and every other value is 0 or false.
        /// </summary>
        public ParameterSettings()
        {
            EncryptionActivated = false;
        }

        /// <summary>
        /// Field initializers run before this body, so these arguments replace the defaults of 20
        /// and true; passing 0 for resetAfterChangeVal really yields 0.
        /// </summary>
        public ParameterSettings(int resetAfterChangeVal, int waitBeforeReloadData, bool clockAvailability, bool doCompareDependenciesOffline, bool doCompareDependenciesOnline, bool encryptionActivated, bool autoScaling)
        {
            mResetAfterChangeVal = resetAfterChangeVal;
            mWaitBeforeReloadData = waitBeforeReloadData;
            mClockAvailability = clockAvailability;
            mDoCompareDependenciesOffline = doCompareDependenciesOffline;
            mDoCompareDependenciesOnline = doCompareDependenciesOnline;
            EncryptionActivated = encryptionActivated;
            mAutoScaling = autoScaling;
        }

        /// <summary>
        /// Readonly, so only an initializer or a constructor can set it; the property has no
        /// setter.
        /// </summary>
        private readonly int mResetAfterChangeVal= 20;
        public int ResetAfterChangeVal
        {
            get { return mResetAfterChangeVal; }
        }

        private readonly int mWaitBeforeReloadData;
        public int WaitBeforeReloadData
        {
            get { return mWaitBeforeReloadData; }
        }

        private readonly bool mClockAvailability = true;
        public bool ClockAvailability
        {
            get { return mClockAvailability; }   
        }

        public bool EncryptionActivated { get; set; }

        private readonly bool mAutoScaling;
        public bool AutoScaling
        {
            get { return mAutoScaling; }
        }


        /// <summary>
        /// Not readonly, unlike the fields above, so the setter below can change it after
        /// construction.
        /// </summary>
        private bool mDoCompareDependenciesOffline;
        public bool DoCompareDependenciesOffline
        {
            get { return mDoCompareDependenciesOffline; }
            set
            {
                if (value != mDoCompareDependenciesOffline)
                    mDoCompareDependenciesOffline = value;
            }
        }

        private bool mDoCompareDependenciesOnline;
        public bool DoCompareDependenciesOnline
        {
            get { return mDoCompareDependenciesOnline; }
            set
            {
                if (value != mDoCompareDependenciesOnline)
                    mDoCompareDependenciesOnline = value;
            }
        }
        
      
    }

}
