/*
 * Containers that shell items are placed in. ProjectProfile through Token take values 0 to 11, and
 * Budget follows at 12. Inserting a member shifts the numbers of every member after it.
 */
namespace Albezo.WebApi.Models.Shell
{
    public enum Container
    {
        ProjectProfile,
        CustomerProfile,
        ContractProfile,
        BudgetProfile,
        OpportunityProfile,
        ResourceProfile,
        RequestProfile,
        ResourceRequestProfile,
        InvoiceProfile,
        Timesheet,
        OpenTask,
        Token,
        // Containers named by the profile and list view configurations.
        Budget,
        Claim,
        CompanyCode,
        Contract,
        Contracts,
        Controls,
        Customer,
        Customers,
        DetailsPage,
        Engagement,
        Hidden,
        Invoice,
        Invoices,
        LeftNavContainer,
        ListView,
        Main,
        Navigation,
        Opportunities,
        Opportunity,
        Person,
        PersonalProfile,
        Project,
        Projects,
        /// <summary>
        /// RESOURCE and Resource are separate members with different numbers. A case-sensitive name
        /// lookup is needed to tell them apart.
        /// </summary>
        RESOURCE,
        Request,
        Requests,
        Resource,
        ResourceRequest,
        ShellNavigation,
        Sidebar,
        Task,
        Tokens
    }
}
