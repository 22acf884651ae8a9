namespace Albezo.BusinessServices.PullNotifications
{
    /// <summary>
    /// Expense report status actions of the expense report status page (action=2 approve, 4 rejected, 5 attention needed, as the reminders link them).
    /// </summary>
    public enum ExpenseStatus
    {
        Approved = 2,
        Rejected = 4,
        AttentionNeeded = 5,
        PendingFinancialApproval = 6
    }
}
