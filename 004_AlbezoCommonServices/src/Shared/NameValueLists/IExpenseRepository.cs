/*
 * Declares expense listings, each taking an ExpenseDTOFilter and selected by resource, engagement,
 * approver type, or optional parameters with a MaxRecords cap.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System.Collections.Generic;
    
    // ReSharper disable InconsistentNaming

    public interface IExpenseRepository
    {
        IEnumerable<ExpenseDTO> GetByResourceId(ExpenseDTOFilter filter);

        IEnumerable<ExpenseDTO> GetByEngagementId(ExpenseDTOFilter filter);

        IEnumerable<ExpenseDTO> GetByApproverId(ApproverTypes approverType, ExpenseDTOFilter filter);

        IEnumerable<ExpenseDTO> GetByOptionalParams(int MaxRecords, ExpenseDTOFilter filter);
    }
}
