using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.Shell
{
    /// <summary>
    /// The ConfigContextHelp entities whose help links the shell shows, each valued as the profile
    /// Container it belongs to, so that the numbers ContextHelpRepository writes into its query
    /// read back as ContextHelpModel.Container.
    /// </summary>
    public enum ContextHelpContainer
    {
        Budget = Container.BudgetProfile,
        Customer = Container.CustomerProfile,
        Engagement = Container.ContractProfile,
        Invoice = Container.InvoiceProfile,
        Opportunity = Container.OpportunityProfile,
        Project = Container.ProjectProfile,
        Resource = Container.ResourceProfile,
        Request = Container.RequestProfile,
        ResourceRequest = Container.ResourceRequestProfile,
        Timesheet = Container.Timesheet
    }
}
