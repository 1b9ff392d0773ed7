/*
 * Connection state and DTM lifecycle states, all with explicit values. DTMState runs from
 * Undefined 0 to Zombie 12, so each number, not the declaration order, defines its state.
 */
namespace Ixmetia.DTMKit.FDT
{
    #region DTMState

    public enum DTMConnectionState
    {
        Connected = 0,
        Disconnected = 1
    };

    public enum DTMState
    {
        Undefined = 0,
        Up = 1,
        NewCreated = 2,
        ExistingCreated = 3,
        NewEnabled = 4,
        Running = 5,
        Configured = 6,
        CommunicationSet = 7,
        Online = 8,
        GoingOnline = 9,
        GoingOffline = 10,
        Destroyed = 11,
        Zombie = 12
    };

    #endregion

}
