using System;
namespace Albezo.WebApi.Models.Invoice
{
    /// <summary>
    /// Represents the Invoice entity.
    /// </summary>
    public class InvoiceModel : BaseModel
    {
        /// <summary>
        /// Getter and Setter for BillingOffice.
        /// </summary>
        public IdentityModel<Guid> BillingOffice { get; set; }
        /// <summary>
        /// Getter and Setter for Contract.
        /// </summary>
        public IdentityModel<Guid> Contract { get; set; }
        /// <summary>
        /// Getter and Setter for CreditNote.
        /// </summary>
        public IdentityModel<Guid?> CreditNote { get; set; }
        /// <summary>
        /// Getter and Setter for Currency.
        /// </summary>
        public IdentityModel<string> Currency { get; set; }
        /// <summary>
        /// Getter and Setter for Customer.
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }
        /// <summary>
        /// Getter and Setter for EntityDate.
        /// </summary>
        public DateTime EntityDate { get; set; }
        /// <summary>
        /// Getter and Setter for Invoice.
        /// </summary>
        public IdentityModel<Guid> Invoice { get; set; }
        /// <summary>
        /// Getter and Setter for PaymentTerms.
        /// </summary>
        public IdentityModel<Guid> PaymentTerms { get; set; }
        /// <summary>
        /// Getter and Setter for Status.
        /// </summary>
        public IdentityModel<string> Status { get; set; }
        /// <summary>
        /// Getter and Setter for StatusChangeDate.
        /// </summary>
        public DateTime StatusChangeDate { get; set; }
        /// <summary>
        /// Getter and Setter for TotalAmount.
        /// </summary>
        public decimal TotalAmount { get; set; }
        /// <summary>
        /// Getter and Setter for UpdatedOn.
        /// </summary>
        public DateTime? UpdatedOn { get; set; }
    }
}
