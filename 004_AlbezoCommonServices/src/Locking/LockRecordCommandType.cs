/*
 * Enumerates lock command kinds with fixed integer values from zero to four.
 */
namespace Albezo.CommonServices.Locking
{
    public enum LockRecordCommandType
    {
        General = 0,

        Tasks = 1,

        UnlockTasks = 2,

        LockSummaryTasks = 3,

        GetPPWProjectLocks = 4
    }
}
