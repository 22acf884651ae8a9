using System;
namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity FixedFee entity model
    /// </summary>
    public class OpportunityFixedFeeModel : BaseModel
    {
        /// <summary>
        /// This property represents Amount.
        /// </summary>
        public decimal Amount { get; set; }
        /// <summary>
        /// This property represents Capital flag.
        /// </summary>
        public Nullable<bool> Capital { get; set; }
        /// <summary>
        /// This property represents Comments.
        /// </summary>
        public string Comments { get; set; }
        /// <summary>
        /// This property represents Description.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// This property represents Fiscal Period.
        /// </summary>
        public IdentityModel<Guid> FiscalPeriod { get; set; }
        /// <summary>
        /// This property represents FixedFeeDate.
        /// </summary>
        public Nullable<DateTime> FixedFeeDate { get; set; }
        /// <summary>
        /// This property represents OpportunityFixedFeeId.
        /// </summary>
        public Guid OpportunityFixedFeeId { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Type.
        /// </summary>
        public IdentityModel<int> Type { get; set; }
    }
}
