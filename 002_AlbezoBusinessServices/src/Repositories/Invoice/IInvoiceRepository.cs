namespace Albezo.BusinessServices.Repositories.Invoice
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Asynchronous read access to invoices and credit notes.
    /// </summary>
    public interface IInvoiceRepository
    {
        /// <summary>
        /// Get the invoice or credit note collection.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="invoiceFilter">
        /// The invoice filter object.
        /// </param>
        /// <returns>
        /// A collection for invoice.
        /// </returns>
        Task<IEnumerable<InvoiceDTO>> GetInvoicesAsync(IExecutionContext executionContext, IInvoiceFilter invoiceFilter = null);
    }
}
