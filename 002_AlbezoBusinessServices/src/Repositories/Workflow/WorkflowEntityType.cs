namespace Albezo.BusinessServices
{
    /// <summary>
    /// Entities that run a workflow.
    /// </summary>
    public enum WorkflowEntityType
    {
        Opportunity,
        Project,
        HelpDeskRequest,
        ResourceRequest
    }
}
