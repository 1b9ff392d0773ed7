/*
 * Workstep states: Undone is 0 and the rest follow in order to DoneFailed 3.
 */
namespace Ixmetia.DTMKit.Sequencing
{
    #region WorkstepState
    public enum WorkstepState
    {
        Undone = 0,
        Running,
        DoneOK,
        DoneFailed
    };
    #endregion
}
