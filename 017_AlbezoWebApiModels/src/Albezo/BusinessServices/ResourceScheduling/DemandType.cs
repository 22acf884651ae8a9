namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// Kind of demand on the resource scheduling worksheet. ProjectedResource is 1, TaskAssignment
    /// 3 and ProjectTeam 4, the numbers the workflow step query casts to this type. The kinds are
    /// combined with | when several are queued. [~ResourceDemandItems].EntityType holds a
    /// three-letter code per kind, which Enum.Parse reads, and the updater and query factories
    /// name some kinds differently; those names share the kind's number. Every other name has its
    /// own number.
    /// </summary>
    public enum DemandType
    {
        None = 0,
        ProjectedResource = 1,
        OpportunityService = 2,
        TaskAssignment = 3,
        ProjectTeam = 4,
        Calendar = 5,
        RequestDemand = 6,

        ENG = ProjectedResource,
        OPP = OpportunityService,
        PRJ = TaskAssignment,
        PRT = ProjectTeam,
        CAL = Calendar,
        REQ = RequestDemand,
        Assignment = TaskAssignment,
        Schedule = Calendar,
        Request = RequestDemand,
        ResourceRequest = RequestDemand,

        CalendarEntry = 7,
        CalendarEvent,
        Engagement,
        Opportunity,
        Project,
        ProjectPlan,
        ProjectRequest,
        Projected,
        ProposedTime,
        Resource,
        ResourceColumnGroup,
        ResourceDemand,
        ResourceLeveling,
        ResourceRequestResources,
        ServiceScheduler,
        Task,
        TaskActivation,
        TaskWithSplits
    }
}
