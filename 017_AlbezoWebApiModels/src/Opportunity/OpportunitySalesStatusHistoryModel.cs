using System;
namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity status history entity model
    /// </summary>
    public class OpportunitySalesStatusHistoryModel : BaseModel
    {
        /// <summary>
        /// This property represents ChangeDate.
        /// </summary>
        public DateTime ChangeDate { get; set; }
        /// <summary>
        /// This property represents ChangedBy.
        /// </summary>
        public IdentityModel<Guid?> ChangedBy { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents OpportunityStatusHistoryId.
        /// </summary>
        public Guid OpportunityStatusHistoryId { get; set; }
        /// <summary>
        /// This property represents Probability.
        /// </summary>
        public Nullable<decimal> Probability { get; set; }
        /// <summary>
        /// This property represents Status.
        /// </summary>
        public IdentityModel<Guid?> Status { get; set; }
    }
}
