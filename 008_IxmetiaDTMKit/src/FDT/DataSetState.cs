/*
 * Four data set states without explicit values, so Default is 0 and AllDataLoaded is 3.
 */
using Ixmetia.DTMKit.Engine;

namespace Ixmetia.DTMKit.FDT
{
    public enum DataSetState
    {
        Default,
        ValidModified,
        InvalidModified,
        AllDataLoaded
    }
}
