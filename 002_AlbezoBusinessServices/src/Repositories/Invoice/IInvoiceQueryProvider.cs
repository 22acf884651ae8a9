/*
 * Builds an invoice query string from a filter plus invoice and credit-note view flags.
 */
namespace Albezo.BusinessServices.Repositories.Invoice
{
    public interface IInvoiceQueryProvider
    {
        string GetRetrievalQueryInvoices(IInvoiceFilter filter, bool viewInvoice, bool viewCreditNote);
    }
}
