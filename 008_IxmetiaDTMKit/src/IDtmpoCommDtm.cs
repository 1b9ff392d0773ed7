using Ixmetia.DTMKit.DeviceDescription;

namespace Ixmetia.DTMKit
{
    /// <summary>
    /// Called by the kernel: Init with the BO first, PrepareToRelease as the last call.
    /// </summary>
    public interface IDtmpoCommDtm
    {
        #region Init

        /// <summary>
        /// Is called by kernel, to the BO 
        /// </summary>
        bool Init(int functionId, DTMBObase bo);

        #endregion

        #region ShutDown

        /// <summary>
        /// Is called to release the BO only! There is no further method call back!
        /// </summary>
        bool PrepareToRelease();

        #endregion
  
    }
}
