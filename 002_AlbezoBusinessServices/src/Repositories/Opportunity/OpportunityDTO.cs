/*
 * Carries one opportunity record: its own fields, a display name for each referenced id, and lists
 * of attachments, resources, competitors, sales teams and status history. Its property names match
 * the column aliases of the main SELECT in OpportunityQueryProvider, where renamed columns such as
 * op.SalesRepId are aliased to SalesRepresentativeId, so each row that query returns lines up with
 * these properties by name.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.WebApi.Models.KnowledgeManagement;

namespace Albezo.BusinessServices.Repositories.Opportunity
{
    public class OpportunityDTO
    {
        public DateTime? ActualClose { get; set; }

        public bool AvailableToAll { get; set; }

        public string AlternateName { get; set; }

        public Guid? AwardedToCompetitorId { get; set; }

        /// <summary>
        /// The query reads this through a LEFT OUTER JOIN wrapped in ISNULL, so when no competitor
        /// is awarded it is an empty string rather than null.
        /// </summary>
        public string AwardedToCompetitorName { get; set; }

        public Guid? BillingOfficeId { get; set; }

        public string BillingOfficeName { get; set; }

        /// <summary>
        /// A string code rather than a Guid; the query joins it to BillingType.Code and returns an
        /// empty string when the opportunity has none.
        /// </summary>
        public string BillingTypeId { get; set; }

        public string BillingTypeName { get; set; }

        public Guid? CampaignId { get; set; }

        public string CampaignName { get; set; }

        public Guid CostCenterId { get; set; }

        public string CostCenterName { get; set; }

        public string CreatedByAlternateName { get; set; }

        public Guid CreatedById { get; set; }

        /// <summary>
        /// Unlike most names here, the query reads this through an INNER JOIN without ISNULL, so an
        /// opportunity whose creator has no Resources row is left out rather than given an empty
        /// name.
        /// </summary>
        public string CreatedByName { get; set; }

        public DateTime CreatedOn { get; set; }

        public string CurrencyId { get; set; }

        public string CurrencyName { get; set; }

        public string CustomerAlternateName { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public string Description { get; set; }

        public Guid FPBillingOfficeId { get; set; }

        public string FPBillingOfficeName { get; set; }

        public bool IncludeInForecast { get; set; }

        public DateTime? InitialClose { get; set; }

        public bool LockBudget { get; set; }

        public string Name { get; set; }

        public Guid OpportunityId { get; set; }

        public Guid? OpportunityTypeId { get; set; }

        public string OpportunityTypeName { get; set; }

        public string OutcomeDescription { get; set; }

        /// <summary>
        /// Each outcome is a separate flag, and nothing in this type ties the four together.
        /// </summary>
        public bool OutcomeLost { get; set; }

        public bool OutcomeNoDecision { get; set; }

        public bool OutcomeOther { get; set; }

        public bool OutcomeWon { get; set; }

        public Guid? PrimaryContactId { get; set; }

        public string PrimaryContactName { get; set; }

        public Guid? PriorityId { get; set; }

        public string PriorityName { get; set; }

        public decimal Probability { get; set; }

        public Guid? ProductId { get; set; }

        public string ProductName { get; set; }

        public Guid? RequestId { get; set; }

        public string RequestNumber { get; set; }

        public decimal? RevenueForecast { get; set; }

        public DateTime? RevisedClose { get; set; }

        public string SalesRepresentativeAlternateName { get; set; }

        /// <summary>
        /// Declared nullable, yet the query reaches the sales representative through an INNER JOIN
        /// on Resources, so an opportunity without one is not returned by it.
        /// </summary>
        public Guid? SalesRepresentativeId { get; set; }

        public string SalesRepresentativeName { get; set; }

        public string StaffingWorkgroupAlternateName { get; set; }

        public Guid StaffingWorkgroupId { get; set; }

        public string StaffingWorkgroupName { get; set; }

        public Guid? StatusId { get; set; }

        public string StatusName { get; set; }

        public string UpdatedByAlternateName { get; set; }

        public Guid? UpdatedById { get; set; }

        public string UpdatedByName { get; set; }

        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// The collections start as empty lists, so a new instance can be added to without a null
        /// check.
        /// </summary>
        public IList<KnowledgeItemDTO> Attachments { get; set; } = new List<KnowledgeItemDTO>();

        public IList<IdentityField<Guid>> AvailableToResources { get; set; } = new List<IdentityField<Guid>>();

        public IList<IdentityField<Guid>> Competitors { get; set; } = new List<IdentityField<Guid>>();

        public IList<IdentityField<Guid>> SalesTeams { get; set; } = new List<IdentityField<Guid>>();

        public IList<OpportunityStatusHistoryDTO> StatusHistories { get; set; } = new List<OpportunityStatusHistoryDTO>();
    }
}
