/*
 * Contract for a component tree. InitDtm2 binds a component to a data set and a DTMBObase,
 * PrepareToReleaseDTM2 shuts it down, Childs exposes its children, and OnlineStateChanged passes
 * the online flag.
 */
using System.Collections.Generic;
using Ixmetia.DTMKit.DeviceDescription;

namespace Ixmetia.DTMKit
{
    public interface IDtm2Component
    {
        #region Init

        void InitDtm2(IParameterDataSetBase dataSet, DTMBObase bo);

        #endregion
        
        #region ShutDown
        
        void PrepareToReleaseDTM2();
        
        #endregion
        
        #region ChildHandling
        
        List<IDtm2Component> Childs { get; }

        #endregion

        void OnlineStateChanged(bool isOnline);
    }
}
