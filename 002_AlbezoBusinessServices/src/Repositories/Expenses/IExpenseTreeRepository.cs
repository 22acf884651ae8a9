/*
 * Declares one read returning a single expense tree object for a resource.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System;
    
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IExpenseTreeRepository
    {
        ExpenseTreeEntity Get(Guid resourceId);
    }
}
