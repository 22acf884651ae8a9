using System;
namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity Service entity model
    /// </summary>
    public class OpportunityServiceModel : BaseModel
    {
        /// <summary>
        /// This property represents BillingAmount.
        /// </summary>
        public decimal BillingAmount { get; set; }
        /// <summary>
        /// This property represents BillingOffice.
        /// </summary>
        public IdentityModel<Guid> BillingOffice { get; set; }
        /// <summary>
        /// This property represents BillingRate.
        /// </summary>
        public Nullable<decimal> BillingRate { get; set; }
        /// <summary>
        /// This property represents BillingRole.
        /// </summary>
        public IdentityModel<Guid> BillingRole { get; set; }
        /// <summary>
        /// This property represents Capital flag.
        /// </summary>
        public Nullable<bool> Capital { get; set; }
        /// <summary>
        /// This property represents Comments.
        /// </summary>
        public string Comments { get; set; }
        /// <summary>
        /// This property represents CostAmount.
        /// </summary>
        public decimal CostAmount { get; set; }
        /// <summary>
        /// This property represents CostRate.
        /// </summary>
        public Nullable<decimal> CostRate { get; set; }
        /// <summary>
        /// This property represents Currency.
        /// </summary>
        public IdentityModel<string> Currency { get; set; }
        /// <summary>
        /// This property represents Days.
        /// </summary>
        public decimal Days { get; set; }
        /// <summary>
        /// This property represents EndDate.
        /// </summary>
        public Nullable<DateTime> EndDate { get; set; }
        /// <summary>
        /// This property represents Fiscal Period.
        /// </summary>
        public IdentityModel<Guid> FiscalPeriod { get; set; }
        /// <summary>
        /// This property represents FixedFee.
        /// </summary>
        public IdentityModel<Guid> FixedFee { get; set; }
        /// <summary>
        /// This property represents FTE.
        /// </summary>
        public decimal FTE { get; set; }
        /// <summary>
        /// This property represents Function.
        /// </summary>
        public IdentityModel<Guid> Function { get; set; }
        /// <summary>
        /// This property represents Hours.
        /// </summary>
        public decimal Hours { get; set; }
        /// <summary>
        /// This property represents Margin.
        /// </summary>
        public decimal Margin { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents OpportunityServiceId.
        /// </summary>
        public Guid OpportunityServiceId { get; set; }
        /// <summary>
        /// This property represents Resource.
        /// </summary>
        public IdentityModel<Guid> Resource { get; set; }
        /// <summary>
        /// This property represents StartDate.
        /// </summary>
        public Nullable<DateTime> StartDate { get; set; }
        /// <summary>
        /// This property represents Type.
        /// </summary>
        public IdentityModel<int> Type { get; set; }
    }
}
