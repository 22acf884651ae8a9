using System;

namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity Competitor entity model
    /// </summary>
    public class OpportunityCompetitorModel : BaseModel
    {
        /// <summary>
        /// This property represents Competitor.
        /// </summary>
        public IdentityModel<Guid> Competitor { get; set; }
        /// <summary>
        /// This property represents Customer.
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }
        /// <summary>
        /// This property represents Opportnity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
    }
}
