namespace Albezo.CommonServices
{
    /// <summary>
    /// Entities of the suite. The number also names an entity's CPTempDB schema
    /// (TempDbUtility.GetIdFromAlbezoEntity), so each member keeps its own value. GlobalWorkgroup
    /// is 30 and Workgroup 31, as the workgroup query writes them; stored filters and views hold
    /// the member names, which Enum.Parse reads back.
    /// </summary>
    public enum AlbezoEntity
    {
        Null,
        ActualAssignment,
        Assignment,
        BGT,
        BusinessComponent,
        Calendar,
        DemandCriteria,
        Engagement,
        IntegrationEndpointMapping,
        InvalidEntity,
        Opportunity,
        Pipeline,
        Project,
        ProjectBudget,
        ProjectRequest,
        ProjectedResource,
        RSW,
        Request,
        RequestResourceInterview,
        RequestResourceProposedResource,
        Resource,
        ResourceCalendarEntry,
        ResourceDemand,
        ResourceDemandAndSchedulingWorkarea,
        ResourceDemandItem,
        ResourceRequest,
        ResourceScheduling,
        ResourceSchedulingTemp,
        ResourceSchedulingWorkbench,
        Resources,
        GlobalWorkgroup = 30,
        Workgroup = 31,
        Schedulable,
        ServiceScheduler,
        ServiceSchedulerProject,
        ServiceSchedulerResource,
        ServiceSchedulerSettings,
        ServiceSchedulerValidator,
        Session,
        Task,
        TaskAssignment,
        Task_Assignment,
        Tasks,
        Worksheet,
        tblExpense
    }
}
