/*
 * Declares one read returning the attachment records of invoiced expenses for a given invoice
 * identifier.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System;
    using System.Collections.Generic;
    
    using Albezo.BusinessServices.WebEntities.Expenses;

    public interface IInvoicedExpensesAttachmentsRepository
    {
        IEnumerable<InvoicedExpensesAttachmentsDTO> Get(Guid invoiceId);
    }
}
