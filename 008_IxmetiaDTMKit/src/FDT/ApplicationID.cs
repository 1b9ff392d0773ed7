/*
 * FDT application identifiers numbered 0 to 11 in alphabetical order. The explicit values keep
 * each number fixed even if the list is reordered.
 */
namespace Ixmetia.DTMKit.FDT
{
    #region ApplicationID

    public enum ApplicationID
    {
        fdtAdjustSetValue = 0,
        fdtAssetManagement = 1,
        fdtAuditTrail = 2,
        fdtConfiguration = 3,
        fdtDiagnosis = 4,
        fdtForce = 5,
        fdtManagement = 6,
        fdtObserve = 7,
        fdtOfflineCompare = 8,
        fdtOfflineParameterize = 9,
        fdtOnlineCompare = 10,
        fdtOnlineParameterize = 11
    };
    #endregion
}
