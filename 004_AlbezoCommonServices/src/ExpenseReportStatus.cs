namespace Albezo.CommonServices
{
    /// <summary>
    /// Approval states an expense report or expense filter is selected by. None and All select
    /// no particular state.
    /// </summary>
    public enum ExpenseReportStatus
    {
        None,
        All,
        Entered,
        Draft,
        Unsubmitted,
        Submitted,
        SubmittedImported,
        SubmittedTimeKeeper,
        SubmittedForThreshold,
        PendingApproval,
        PendingFinanceApproval,
        PreFinalized,
        Finalized,
        Approved,
        Disapproved,
        Rejected,
        RejectedAsManager,
        RejectedAsThresholdManager,
        RejectedAsFinance,
        RepliedByManager,
        RepliedByManagerImported,
        RepliedByFinance,
        Remitted,
        RemittedTimeKeeper,
        Reversed,
        Removed,
        Deleted
    }
}
