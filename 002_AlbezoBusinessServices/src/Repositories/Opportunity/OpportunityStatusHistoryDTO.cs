/*
 * Records one change of an opportunity's status: the new status id and name, when the change
 * happened, who made it (id, name and alternate name), and an optional probability.
 */
using System;

namespace Albezo.BusinessServices.Repositories.Opportunity
{
    public class OpportunityStatusHistoryDTO
    {
        public DateTime ChangeDate { get; set; }
        public string ChangedByAlternateName { get; set; }
        public Guid ChangedById { get; set; }
        public string ChangedByName { get; set; }
        public Guid OpportunityId { get; set; }
        public Guid OpportunityStatusHistoryId { get; set; }
        public decimal? Probability { get; set; }
        public Guid StatusId { get; set; }
        public string StatusName { get; set; }
    }
}
