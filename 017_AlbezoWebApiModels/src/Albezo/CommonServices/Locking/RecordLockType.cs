namespace Albezo.CommonServices.Locking
{
    /// <summary>
    /// Kind of a record lock and the place it was taken from. The member names are written to
    /// RecordLock (LockedFrom, RecordType) and parsed back, so each name has its own value.
    /// </summary>
    public enum RecordLockType
    {
        None,
        unknown,
        Assignments,
        BuildCalendars,
        Calendar,
        CalendarEventDemand,
        DemandType,
        Exclusive,
        OSLPlanSummary,
        OpportunityService,
        OpportunitySkill,
        ProjectPlanningWorksheet,
        ProjectTeam,
        ProjectTeamDemand,
        ProjectedResource,
        ProjectedResourceDemand,
        ProjectedResources,
        Projects,
        RequestDemand,
        ResourceDemandSave,
        ResourceInstanceDemand,
        ResourceLevelingDemand,
        ResourceSchedulingWorksheet,
        ServiceScheduler,
        Task,
        TaskAssignmentOnTask,
        TaskDemand,
        TaskRecordLock
    }
}
