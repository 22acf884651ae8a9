namespace Albezo.CommonServices.Locking
{
    /// <summary>
    /// Outcome of a record lock for the calling user. The numbers are those of the lock status
    /// query in EntityLock (0 none, 1 locked by me, 2 locked by another user, 3 locked by me from
    /// another place, 4 denied). The callers name the same outcomes in several ways, so those names
    /// share the numbers.
    /// </summary>
    public enum LockStatus
    {
        NoLock = 0,
        Unlocked = NoLock,

        LockedBySelf = 1,
        Acquired = LockedBySelf,
        LockAcquired = LockedBySelf,
        Owner = LockedBySelf,
        LockOwnedByCurrentUser = LockedBySelf,
        SuccesfullyLockedByMe = LockedBySelf,

        LockedByOtherUser = 2,
        Locked = LockedByOtherUser,
        LockedByAnotherUser = LockedByOtherUser,
        SuccesfullyLockedByAnotherUser = LockedByOtherUser,

        LockFromOtherApplication = 3,
        LockOwnedByCurrentUserFromDifferentMachine = LockFromOtherApplication,
        AlreadyLockedByMe = LockFromOtherApplication,

        Denied = 4
    }
}
