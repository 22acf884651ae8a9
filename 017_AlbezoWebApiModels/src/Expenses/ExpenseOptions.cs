/*
 * Expense options as int flags over bits 0 to 15. Each option is tested on its own bit.
 */
using System;

namespace Albezo.WebApi.Models.Expenses
{
    [Flags]
    public enum ExpenseOptions
    {
        AllLocations = 1 << 0,
        AllowExpenseLocationOverride = 1 << 1,
        AllowExpenseOverride = 1 << 2,
        AllowNonProjectLocations = 1 << 3,
        AllWorkCodes = 1 << 4,
        AttachmentRequired = 1 << 5,
        /// <summary>
        /// Combined example: Billable | Reimbursable is 64 + 8192 = 8256.
        /// </summary>
        Billable = 1 << 6,
        Capital = 1 << 7,
        Editable = 1 << 8,
        EnableCurrency = 1 << 9,
        FederalAudit = 1 << 10,
        FixedQuantity = 1 << 11,
        FixedUnitCost = 1 << 12,
        Reimbursable = 1 << 13,
        Rejected = 1 << 14,
        SubmittedForApproval = 1 << 15,
    }
}
