/*
 * Holds one fixed fee planned against an opportunity: its amount, description, comments, date,
 * capital flag and fiscal period, keyed by its own id and the opportunity's id.
 */
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;
    using BO = Albezo.BusinessServices.Opportunity;

    public class OpportunityFixedFeeDTO
    {
        public decimal Amount { get; set; }

        public bool? Capital { get; set; }

        public string Comments { get; set; }

        public string Description { get; set; }

        public Guid FiscalPeriodId { get; set; }

        public string FiscalPeriodName { get; set; }

        public DateTime? FixedFeeDate { get; set; }

        public Guid OpportunityFixedFeeId { get; set; }

        public Guid OpportunityId { get; set; }

        public string OpportunityName { get; set; }

        public int Type { get; set; }
    }
}
