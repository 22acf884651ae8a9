using System;
using System.Linq;

namespace Albezo.BusinessServices.Repositories.Invoice
{
    /// <summary>
    /// Represents an invoice retrieved from the database.
    /// </summary>
    public class InvoiceDTO
    {
        /// <summary>
        /// Gets or sets the billing office identifier.
        /// </summary>
        /// <value>The billing office identifier.</value>
        public Guid BillingOfficeId { get; set; }

        /// <summary>
        /// Gets or sets the name of the billing office.
        /// </summary>
        /// <value>The name of the billing office.</value>
        public string BillingOfficeName { get; set; }

        /// <summary>
        /// Gets or sets the contract identifier.
        /// </summary>
        /// <value>The contract identifier.</value>
        public Guid ContractId { get; set; }

        /// <summary>
        /// Gets or sets the name of the contract.
        /// </summary>
        /// <value>The name of the contract.</value>
        public string ContractName { get; set; }

        /// <summary>
        /// Gets or sets the credit note identifier.
        /// </summary>
        /// <value>The credit note identifier.</value>
        public Guid? CreditNoteId { get; set; }

        /// <summary>
        /// Gets or sets the currency identifier.
        /// </summary>
        /// <value>The currency identifier.</value>
        public string CurrencyId { get; set; }

        /// <summary>
        /// Gets or sets the name of the currency.
        /// </summary>
        /// <value>The name of the currency.</value>
        public string CurrencyName { get; set; }

        /// <summary>
        /// Gets or sets the customer identifier.
        /// </summary>
        /// <value>The customer identifier.</value>
        public Guid CustomerId { get; set; }

        /// <summary>
        /// Gets or sets the name of the customer.
        /// </summary>
        /// <value>The name of the customer.</value>
        public string CustomerName { get; set; }

        /// <summary>
        /// Gets or sets the entity invoice or credit note date.
        /// </summary>
        /// <value>The entity invoice or credit note date.</value>
        public DateTime EntityDate { get; set; }

        /// <summary>
        /// Gets or sets the invoice identifier.
        /// </summary>
        /// <value>The invoice identifier.</value>
        public Guid InvoiceId { get; set; }

        /// <summary>
        /// Gets or sets the invoice or credit note number.
        /// </summary>
        /// <value>The invoice or credit note number.</value>
        public string InvoiceNumber { get; set; }

        /// <summary>
        /// Gets or sets the payment terms identifier.
        /// </summary>
        /// <value>The payment terms identifier.</value>
        public Guid PaymentTermsId { get; set; }

        /// <summary>
        /// Gets or sets the name of the payment terms.
        /// </summary>
        /// <value>The name of the payment terms.</value>
        public string PaymentTermsName { get; set; }

        /// <summary>
        /// Gets or sets the status change date.
        /// </summary>
        /// <value>The status change date.</value>
        public DateTime StatusChangeDate { get; set; }

        /// <summary>
        /// Gets or sets the invoice or credit note status code.
        /// </summary>
        /// <value>The invoice or credit note status code.</value>
        public string StatusId { get; set; }

        /// <summary>
        /// Gets or sets the name of the status.
        /// </summary>
        /// <value>The name of the status.</value>
        public string StatusName { get; set; }

        /// <summary>
        /// Gets or sets the total amount.
        /// </summary>
        /// <value>The total amount.</value>
        public decimal TotalAmount { get; set; }

        /// <summary>
        /// Gets or sets the updated on timestamp.
        /// </summary>
        /// <value>The updated on timestamp.</value>
        public DateTime? UpdatedOn { get; set; }
    }
}
