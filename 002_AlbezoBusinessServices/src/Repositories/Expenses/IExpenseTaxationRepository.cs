/*
 * Declares one parameterless read that returns a sequence of expense taxation records.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IExpenseTaxationRepository
    {
        IEnumerable<ExpenseTaxationDTO> Get();
    }
}
