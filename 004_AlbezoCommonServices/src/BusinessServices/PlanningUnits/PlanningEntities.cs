namespace Albezo.BusinessServices.PlanningUnits
{
    /// <summary>
    /// The planning areas whose effort a company may plan in its own unit (see
    /// IExecutionContext.PlanningUnits). Declared here, beside its callers in the common services,
    /// because this assembly cannot reference the business services.
    /// </summary>
    public enum PlanningEntities
    {
        InitialEstimate,
        Demand,
        ProjectSchedule,
        ServiceRole
    }
}
