using System;

namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity Sales Team entity model
    /// </summary>
    public class OpportunitySalesTeamModel : BaseModel
    {
        /// <summary>
        /// This property represents Customer.
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Resource.
        /// </summary>
        public IdentityModel<Guid> Resource { get; set; }
    }
}
