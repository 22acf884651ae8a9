/*
 * Holds forecast financial figures for one opportunity in a fiscal period and date range:
 * quantity, cost, billing and margin, all nullable so missing figures stay distinct from zero.
 */
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;

    public class OpportunityForecastFinancialInfoDTO
    {
        public decimal? BillingAmount { get; set; }

        public decimal? CostAmount { get; set; }

        public DateTime? EndDate { get; set; }

        public Guid FiscalPeriodId { get; set; }

        public string FiscalPeriodName { get; set; }

        public decimal? Margin { get; set; }

        public Guid OpportunityId { get; set; }

        public string OpportunityName { get; set; }

        public decimal? Quantity { get; set; }

        public DateTime? StartDate { get; set; }

        public int Type { get; set; }
    }
}
