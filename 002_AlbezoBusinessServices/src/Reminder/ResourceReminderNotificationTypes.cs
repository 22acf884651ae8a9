/*
 * Defines the reminder kinds as an enum with no explicit values, so each member's number is its
 * position from zero: CreditNoteApprove is 0 and UnsubmittedTimeReminder, the 36th member, is 35.
 */
namespace Albezo.BusinessServices
{
    /// <summary>
    /// The kinds of reminder notifications a resource is shown; each monitor job populates one kind.
    /// </summary>
    public enum ResourceReminderNotificationTypes
    {
        /// <summary>
        /// Inserting, removing or reordering a member renumbers every member after it, which
        /// changes the meaning of any value kept as a number rather than a name.
        /// </summary>
        CreditNoteApprove,
        ExpenseReport,
        ExpenseReportApproved,
        ExpenseReportRejected,
        ExpenseRejected,
        ExpenseRejection,
        ExpenseApproveReminder,
        InvoiceApprove,
        InvoiceApproveReminder,
        KnowledgeItemAccessRequest,
        LateTask,
        OpenRequests,
        OpportunityWorkflow,
        PlannedOpportunityBudgetAddition,
        PlannedProjectAddition,
        PlannedResourceAddition,
        ProjectWorkflow,
        RejectedExpenseReminder,
        RejectedExpenseReportReminder,
        RejectedRequests,
        RejectedTime,
        Rejection,
        Requests,
        RequestWorkflow,
        RequestedResourceChangesFailed,
        ResourceRequestWorkflow,
        ResourceRequestsToReview,
        SupportItemApprove,
        TimeApprove,
        TimeApproveReminder,
        UnstatusedTask,
        UnsubmittedExpense,
        UnsubmittedExpenseReports,
        UnsubmittedExpenseReportsReminder,
        UnsubmittedTime,
        UnsubmittedTimeReminder
    }
}
