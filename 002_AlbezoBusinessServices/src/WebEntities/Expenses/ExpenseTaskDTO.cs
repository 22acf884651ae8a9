using System;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of expense task
    /// </summary>
    public class ExpenseTaskDTO
    {
        /// <summary>
        /// Gets or sets the associated fixed fee amount.
        /// </summary>
        /// <value>
        /// The associated fixed fee amount.
        /// </value>
        public Decimal? AssociatedFixedFeeAmount { get; set; }

        /// <summary>
        /// Gets or sets the associated fixed fee date.
        /// </summary>
        /// <value>
        /// The associated fixed fee date.
        /// </value>
        public DateTime? AssociatedFixedFeeDate { get; set; }

        /// <summary>
        /// Gets or sets the associated fixed fee deliverable.
        /// </summary>
        /// <value>
        /// The associated fixed fee deliverable.
        /// </value>
        public string AssociatedFixedFeeDeliverable { get; set; }

        /// <summary>
        /// Gets or sets the associated fixed fee identifier.
        /// </summary>
        /// <value>
        /// The associated fixed fee identifier.
        /// </value>
        public Guid? AssociatedFixedFeeId { get; set; }

        /// <summary>
        /// Gets or sets the project identifier.
        /// </summary>
        /// <value>
        /// The project identifier.
        /// </value>
        public Guid ProjectId { get; set; }

        /// <summary>
        /// Gets or sets the task identifier.
        /// </summary>
        /// <value>
        /// The task identifier.
        /// </value>
        public Guid TaskId { get; set; }


        /// <summary>
        /// Gets or sets the name of the task.
        /// </summary>
        /// <value>
        /// The name of the task.
        /// </value>
        public string TaskName { get; set; }
    }
}
