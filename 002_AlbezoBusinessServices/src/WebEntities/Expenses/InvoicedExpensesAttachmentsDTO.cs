using System;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of invoiced expenses attachments.
    /// </summary>
    public class InvoicedExpensesAttachmentsDTO : ExpenseAttachmentDTO
    {
        /// <summary>
        /// Gets or sets the associated invoiceId.
        /// </summary>
        /// <value>
        /// The invoice unique id.
        /// </value>
        public Guid InvoiceId { get; set; }

        /// <summary>
        /// Gets or sets the associated projectname.
        /// </summary>
        /// <value>
        /// The project name.
        /// </value>
        public string ProjectName { get; set; }

        /// <summary>
        /// Gets or sets the type of the expense.
        /// </summary>
        /// <value>
        /// The type of the expense.
        /// </value>
        public string ExpenseType { get; set; }

        /// <summary>
        /// Gets or sets the total expense amount.
        /// </summary>
        /// <value>
        /// The total amount of an expense.
        /// </value>
        public decimal TotalAmount { get; set; }

        /// <summary>
        /// Gets or sets the expense resourceId.
        /// </summary>
        /// <value>
        /// The resource unique id.
        /// </value>
        public Guid ExpenseResourceId { get; set; }

        /// <summary>
        /// Gets or sets the name of the resource associated with the expense.
        /// </summary>
        /// <value>
        /// The name of the resource.
        /// </value>
        public string ExpenseResourceName { get; set; }

        /// <summary>
        /// Gets or sets the expense date.
        /// </summary>
        /// <value>
        /// The expense date.
        /// </value>
        public DateTime ExpenseDate { get; set; }

        /// <summary>
        /// Gets or sets the expense currency code.
        /// </summary>
        /// <value>
        /// The expense currency code.
        /// </value>
        public string CurrencyCode { get; set; }
    }
}
