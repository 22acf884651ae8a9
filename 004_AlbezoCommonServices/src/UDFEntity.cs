namespace Albezo.CommonServices
{
    /// <summary>
    /// The entities that carry configurable fields (UDFs). A member's name is the entity name the
    /// database and caches key by (entityType.ToString()); the budget item members carry their
    /// item type letter at index 6 (BudgetService -> "S"), which BudgetUdfItemsNameValueList reads.
    /// </summary>
    public enum UDFEntity
    {
        Activity,
        Assignment,
        BillingOffice,
        BudgetExpense,
        BudgetFixedFee,
        BudgetProduct,
        BudgetService,
        Client,
        CompanyResourceAssignment,
        Contact,
        Contract,
        Employee,
        Expense,
        FundSource,
        HumanResourceEarningProfile,
        HumanResourcesCostScheduleChange,
        Invoice,
        InvoiceTask,
        Item,
        OpportunityResource,
        Organization,
        PlannedTask,
        PlannedTaskResource,
        Project,
        ProjectedExpense,
        ProjectResourceAssignment,
        ProjectTask,
        Qualification,
        Request,
        Resource,
        ResourceAssignment,
        ResourceRequest,
        ResourceRequestProject,
        ResourceRequestTask,
        Staff,
        Task,
        WorkerPerson
    }
}
