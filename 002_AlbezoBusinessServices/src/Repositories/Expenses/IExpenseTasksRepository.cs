/*
 * Declares one read returning expense task records for a given resource identifier.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System;
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IExpenseTasksRepository
    {
        IEnumerable<ExpenseTaskDTO> Get(Guid resourceId);
    }
}
