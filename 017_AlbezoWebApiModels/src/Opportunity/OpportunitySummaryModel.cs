using System;
namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity summary entity model
    /// </summary>
    public class OpportunitySummaryModel : BaseModel
    {
        /// <summary>
        /// This property represents ActualClose.
        /// </summary>
        public Nullable<DateTime> ActualClose { get; set; }
        /// <summary>
        /// This property represents Currency.
        /// </summary>
        public IdentityModel<string> Currency { get; set; }
        /// <summary>
        /// This property represents Customer.
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }
        /// <summary>
        /// This property represents InitialClose.
        /// </summary>
        public Nullable<DateTime> InitialClose { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Probability.
        /// </summary>
        public decimal Probability { get; set; }
        /// <summary>
        /// This property represents RevenueForecast.
        /// </summary>
        public decimal RevenueForecast { get; set; }
        /// <summary>
        /// This property represents RevisedClose.
        /// </summary>
        public Nullable<DateTime> RevisedClose { get; set; }
        /// <summary>
        /// This property represents Status.
        /// </summary>
        public IdentityModel<Guid> Status { get; set; }
    }
}
