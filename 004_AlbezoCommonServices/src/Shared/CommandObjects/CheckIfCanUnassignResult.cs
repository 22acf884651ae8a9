namespace Albezo.CommonServices.Shared.CommandObjects
{
    /// <summary>
    /// Why a resource cannot be unassigned from its workgroup on a date: the ReturnValue of the
    /// CheckIfCanUnassign check (CheckCommand). 0 is left free, as callers treat it as success.
    /// </summary>
    public enum CheckIfCanUnassignResult
    {
        AlreadyUnassigned = 1,
        EffectiveDateBeforeRetiredOrDeleteDate = 2,
        NotThroughClientAdministrator = 3
    }
}
