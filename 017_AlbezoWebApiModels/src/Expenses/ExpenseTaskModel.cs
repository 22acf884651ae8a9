using System;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// Represents an Expense Task Model class.
    /// </summary>
    public class ExpenseTaskModel
    {
        /// <summary>
        /// Gets or sets Fixed Fee amount
        /// </summary>
        public decimal? AssociatedFixedFeeAmount { set; get; }

        /// <summary>
        /// Gets or sets Fixed Fee date
        /// </summary>
        public DateTime? AssociatedFixedFeeDate { set; get; }

        /// <summary>
        /// Gets or sets Fixed Fee deliverable
        /// </summary>
        public string AssociatedFixedFeeDeliverable { set; get; }

        /// <summary>
        /// Gets or sets Fixed Fee id
        /// </summary>
        public Guid? AssociatedFixedFeeId { set; get; }

        /// <summary>
        /// Gets or sets Project id
        /// </summary>
        public Guid ProjectId { set; get; }

        /// <summary>
        /// Gets or sets Associated Task
        /// </summary>
        public IdentityModel<Guid> Task { set; get; }
    }
}
