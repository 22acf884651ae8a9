/*
 * Declares expense attachment storage: Add takes a DTO and returns an int, while Delete and Get
 * use a separate filter type.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IExpenseAttachmentRepository
    {
        int Add(ExpenseAttachmentDTO filter);

        void Delete(ExpenseAttachmentDTOFilter filter);

        ExpenseAttachmentDTO Get(ExpenseAttachmentDTOFilter filter);
    }
}
