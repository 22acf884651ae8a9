/*
 * Carries one service line of an opportunity as flat, settable properties with no logic. Ids are
 * paired with display names for billing office, billing role, fiscal period, fixed fee, function,
 * resource and opportunity. The rest are amounts, rates, hours, days, FTE, margin and dates.
 * Rates, the fixed fee amount and date, Capital and the start and end dates are nullable. The
 * amounts, hours, days, FTE and margin are not nullable, so they always hold a value.
 */
using System;

namespace Albezo.BusinessServices.Repositories.Opportunity
{
    public class OpportunityServiceDTO
    {
        public decimal BillingAmount { get; set; }
        public Guid BillingOfficeId { get; set; }
        public string BillingOfficeName { get; set; }
        public decimal? BillingRate { get; set; }
        public Guid BillingRoleId { get; set; }
        public string BillingRoleName { get; set; }
        public bool? Capital { get; set; }
        public string Comments { get; set; }
        public decimal CostAmount { get; set; }
        public decimal? CostRate { get; set; }
        public string CurrencyId { get; set; }
        public string CurrencyName { get; set; }
        public decimal Days { get; set; }
        public DateTime? EndDate { get; set; }
        public Guid FiscalPeriodId { get; set; }
        public string FiscalPeriodName { get; set; }
        public decimal? FixedFeeAmount { get; set; }
        public DateTime? FixedFeeDate { get; set; }
        public Guid FixedFeeId { get; set; }
        public string FixedFeeName { get; set; }
        public decimal FTE { get; set; }
        public Guid FunctionId { get; set; }
        public string FunctionName { get; set; }
        public decimal Hours { get; set; }
        public decimal Margin { get; set; }
        public Guid OpportunityId { get; set; }
        public string OpportunityName { get; set; }
        public Guid OpportunityServiceId { get; set; }
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
        public DateTime? StartDate { get; set; }
        /// <summary>
        /// Type is a plain int, and nothing here limits its range.
        /// </summary>
        public int Type { get; set; }
    }
}
