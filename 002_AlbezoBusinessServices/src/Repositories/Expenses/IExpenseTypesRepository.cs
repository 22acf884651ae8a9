/*
 * Declares one parameterless read that returns a sequence of expense type records.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IExpenseTypesRepository
    {
        IEnumerable<ExpenseTypeDTO> Get();
    }
}
