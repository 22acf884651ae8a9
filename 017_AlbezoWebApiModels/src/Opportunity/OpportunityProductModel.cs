using System;
namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity Product entity model
    /// </summary>
    public class OpportunityProductModel : BaseModel
    {
        /// <summary>
        /// This property represents BillingAmount.
        /// </summary>
        public decimal BillingAmount { get; set; }
        /// <summary>
        /// This property represents Capital flag.
        /// </summary>
        public Nullable<bool> Capital { get; set; }
        /// <summary>
        /// This property represents CostAmount.
        /// </summary>
        public decimal CostAmount { get; set; }
        /// <summary>
        /// This property represents Description.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// This property represents DetailDate.
        /// </summary>
        public Nullable<DateTime> DetailDate { get; set; }
        /// <summary>
        /// This property represents Fiscal Period.
        /// </summary>
        public IdentityModel<Guid> FiscalPeriod { get; set; }
        /// <summary>
        /// This property represents Margin.
        /// </summary>
        public decimal Margin { get; set; }
        /// <summary>
        /// This property represents OpportunityDetailId.
        /// </summary>
        public Guid OpportunityDetailId { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Product.
        /// </summary>
        public IdentityModel<Guid> Product { get; set; }
        /// <summary>
        /// This property represents Quantity.
        /// </summary>
        public decimal Quantity { get; set; }
        /// <summary>
        /// This property represents Type.
        /// </summary>
        public IdentityModel<int> Type { get; set; }
        /// <summary>
        /// This property represents UnitCost.
        /// </summary>
        public Nullable<decimal> UnitCost { get; set; }
        /// <summary>
        /// This property represents UnitPrice.
        /// </summary>
        public Nullable<decimal> UnitPrice { get; set; }
    }
}
