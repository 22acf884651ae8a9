using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of expense attachments
    /// </summary>
    public class ExpenseAttachmentDTOFilter
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExpenseAttachmentDTOFilter"/> class.
        /// </summary>
        public ExpenseAttachmentDTOFilter()
        {
            // Starting with an empty list lets callers enumerate without a null check; it stays
            // empty unless someone assigns or fills it.
            this.AssociatedExpenses = new List<Guid>();
        }

        /// <summary>
        /// Gets or sets the associated expenses.
        /// </summary>
        /// <value>
        /// The associated expenses.
        /// </value>
        public IEnumerable<Guid> AssociatedExpenses { get; set; }

        /// <summary>
        /// Expense attachment id.
        /// </summary>
        public Guid AttachmentId { get; set; }

        /// <summary>
        /// Gets or sets the associated expenseId.
        /// </summary>
        /// <value>
        /// The expense unique id.
        /// </value>
        public Guid ExpenseId { get; set; }

        /// <summary>
        /// Gets or sets the expensereportId.
        /// </summary>
        /// <value>
        /// The expense report unique id.
        /// </value>
        public Guid ExpenseReportId { get; set; }
    }

    /// <seealso cref="ExpenseAttachmentDTOFilter" />
    public class ExpenseAttachmentDTO : ExpenseAttachmentDTOFilter
    {
        /// <summary>
        /// Attachment file data.
        /// </summary>
		public byte[] Attachment { get; set; }

        /// <summary>
        /// Get created by.
        /// </summary>
        public Guid CreatedBy { get; set; }

        /// <summary>
        /// Get created by.
        /// </summary>
        public string CreatedByName { get; set; }

        /// <summary>
        /// Gets or sets created on.
        /// </summary>
        /// <value>
        /// The created on.
        /// </value>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        /// <value>
        /// The description.
        /// </value>
        public string Description { get; set; }

        /// <summary>
        /// Get entity type.
        /// </summary>
        public string EntityType { get; set; }

        /// <summary>
        /// Gets or sets the file extension.
        /// </summary>
        /// <value>
        /// The file extension.
        /// </value>
        public string FileExtension { get; set; }

        /// <summary>
        /// Gets or sets the name of the file.
        /// </summary>
        /// <value>
        /// The name of the file.
        /// </value>
        public string FileName { get; set; }

        /// <summary>
        /// Gets or sets the updated by.
        /// </summary>
        /// <value>
        /// The updated by.
        /// </value>
        public Guid? UpdatedBy { get; set; }

        /// <summary>
        /// Get updated by.
        /// </summary>
        public string UpdatedByName { get; set; }

        /// <summary>
        /// Gets or sets the updated on.
        /// </summary>
        /// <value>
        /// The updated on.
        /// </value>
        public DateTime? UpdatedOn { get; set; }
    }
}
