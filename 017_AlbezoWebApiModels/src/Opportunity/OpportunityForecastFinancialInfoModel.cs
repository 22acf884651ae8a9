using System;

namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity forecast financial info entity model
    /// </summary>
    public class OpportunityForecastFinancialInfoModel : BaseModel
    {
        /// <summary>
        /// This property represents BillingAmount.
        /// </summary>
        public Nullable<decimal> BillingAmount { get; set; }
        /// <summary>
        /// This property represents CostAmount.
        /// </summary>
        public Nullable<decimal> CostAmount { get; set; }
        /// <summary>
        /// This property represents End Date.
        /// </summary>
        public Nullable<DateTime> EndDate { get; set; }
        /// <summary>
        /// This property represents Fiscal Period.
        /// </summary>
        public IdentityModel<Nullable<Guid>> FiscalPeriod { get; set; }
        /// <summary>
        /// This property represents Margin.
        /// </summary>
        public Nullable<decimal> Margin { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Quantity.
        /// </summary>
        public Nullable<decimal> Quantity { get; set; }
        /// <summary>
        /// This property represents Start Date.
        /// </summary>
        public Nullable<DateTime> StartDate { get; set; }
        /// <summary>
        /// This property represents Type.
        /// </summary>
        public IdentityModel<int> Type { get; set; }
    }
}
