/*
 * Declares one read returning the expense fixed fee records for a given resource identifier.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System;
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IExpenseFixedFeesRepository
    {
        IEnumerable<ExpenseFixedFeeDTO> Get(Guid resourceId);
    }
}
