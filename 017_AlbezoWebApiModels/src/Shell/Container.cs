namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Members keep their order as ints; add new ones at the end.
    /// </summary>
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
        Token
    }
}
