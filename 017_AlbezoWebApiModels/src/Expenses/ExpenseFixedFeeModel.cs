using System;

namespace Albezo.WebApi.Models.Expenses
{
    /// <summary>
    /// The model which represents the expense fixed fee info.
    /// </summary>
    public class ExpenseFixedFeeModel : BaseModel
    {
        /// <summary>
        /// Getter and Setter of Billing Amount.
        /// </summary>
        public decimal? BillingAmount { get; set; }
        /// <summary>
        /// Getter and Setter of Billing Date.
        /// </summary>
        public DateTime? BillingDate { get; set; }
        /// <summary>
        /// Getter and Setter of Deliverable.
        /// </summary>
        public string Deliverable { get; set; }
        /// <summary>
        /// Getter and Setter of EngagementId.
        /// </summary>
        public Guid? EngagementId { get; set; }
        /// <summary>
        /// Getter and Setter of FixedFeeId.
        /// </summary>
        public Guid? FixedFeeId { get; set; }
    }
}
