using System;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of expense fixed fees
    /// </summary>
    public class ExpenseFixedFeeDTO
    {
        /// <summary>
        /// Gets or sets the billing amount.
        /// </summary>
        /// <value>
        /// The billing amount.
        /// </value>
        public decimal BillingAmount { get; set; }

        /// <summary>
        /// Gets or sets the billing date.
        /// </summary>
        /// <value>
        /// The billing date.
        /// </value>
        public DateTime BillingDate { get; set; }

        /// <summary>
        /// Gets or sets the deliverable.
        /// </summary>
        /// <value>
        /// The deliverable.
        /// </value>
        public string Deliverable { get; set; }

        /// <summary>
        /// Gets or sets the engagement id.
        /// </summary>
        /// <value>
        /// The engagement id.
        /// </value>
        public Guid EngagementId { get; set; }

        /// <summary>
        /// Gets or sets the fixed fee identifier.
        /// </summary>
        /// <value>
        /// The fixed fee identifier.
        /// </value>
        public Guid FixedFeeId { get; set; }
    }
}
