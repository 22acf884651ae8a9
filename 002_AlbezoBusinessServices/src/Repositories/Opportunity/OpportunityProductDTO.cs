/*
 * Holds one product line planned against an opportunity, with the product and the fiscal period
 * each given as an id and a display name.
 */
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;
    using BO = Albezo.BusinessServices.Opportunity;
    
    public class OpportunityProductDTO
    {
        public decimal BillingAmount { get; set; }

        public bool? Capital { get; set; }

        public decimal CostAmount { get; set; }

        public string Description { get; set; }

        public DateTime? DetailDate { get; set; }

        public Guid FiscalPeriodId { get; set; }

        public string FiscalPeriodName { get; set; }

        public decimal Margin { get; set; }

        public Guid OpportunityDetailId { get; set; }

        public Guid OpportunityId { get; set; }

        public string OpportunityName { get; set; }

        public Guid ProductId { get; set; }

        public string ProductName { get; set; }

        public decimal Quantity { get; set; }

        public int Type { get; set; }

        /// <summary>
        /// Unit cost and unit price may be null, while quantity and the cost, billing and margin
        /// amounts are non-nullable and read as zero when never set.
        /// </summary>
        public decimal? UnitCost { get; set; }

        public decimal? UnitPrice { get; set; }
    }
}
