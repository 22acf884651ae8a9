using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity entity model
    /// </summary>
    public class OpportunityModel : BaseModel
    {
        /// <summary>
        /// This property represents ActualClose.
        /// </summary>
        public Nullable<DateTime> ActualClose { get; set; }
        /// <summary>
        /// This property represents a list of Attachments.
        /// </summary>
        public IList<Albezo.WebApi.Models.KnowledgeManagement.KnowledgeItemModel> Attachments { get; set; }
        /// <summary>
        /// This property represents which is to determine if is available to entire company or not.
        /// </summary>
        public bool AvailableToAll { get; set; }
        /// <summary>
        /// This property represents AwardedToCompetitor.
        /// </summary>
        public IdentityModel<Guid?> AwardedToCompetitor { get; set; }
        /// <summary>
        /// This property represents BillingOffice.
        /// </summary>
        public IdentityModel<Guid?> BillingOffice { get; set; }
        /// <summary>
        /// This property represents BillingType.
        /// </summary>
        public IdentityModel<string> BillingType { get; set; }
        /// <summary>
        /// This property represents Campaign.
        /// </summary>
        public IdentityModel<Nullable<Guid>> Campaign { get; set; }
        /// <summary>
        /// This property represents CostCenter.
        /// </summary>
        public IdentityModel<Guid> CostCenter { get; set; }
        /// <summary>
        /// This property represents CreatedBy.
        /// </summary>
        public IdentityModel<Guid> CreatedBy { get; set; }
        /// <summary>
        /// This property represents CreatedOn.
        /// </summary>
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// This property represents Currency.
        /// </summary>
        public IdentityModel<string> Currency { get; set; }
        /// <summary>
        /// This property represents Customer.
        /// </summary>
        public IdentityModel<Guid> Customer { get; set; }
        /// <summary>
        /// This property represents Description.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// This property represents Details.
        /// </summary>
        public string Details { get; set; }
        /// <summary>
        /// This property represents ExternalClient.
        /// </summary>
        public bool ExternalClient { get; set; }
        /// <summary>
        /// This property represents FPBillingOffice.
        /// </summary>
        public IdentityModel<Guid> FPBillingOffice { get; set; }
        /// <summary>
        /// This property represents HistoryComments.
        /// </summary>
        public string HistoryComments { get; set; }
        /// <summary>
        /// This property represents IncludeInForecast.
        /// </summary>
        public bool IncludeInForecast { get; set; }
        /// <summary>
        /// This property represents InitialClose.
        /// </summary>
        public Nullable<DateTime> InitialClose { get; set; }
        /// <summary>
        /// This property represents LockBudget.
        /// </summary>
        public bool LockBudget { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Outcome.
        /// </summary>
        public IdentityModel<short> Outcome { get; set; }
        /// <summary>
        /// This property represents OutcomeDescription.
        /// </summary>
        public string OutcomeDescription { get; set; }
        /// <summary>
        /// This property represents PrimaryContact.
        /// </summary>
        public IdentityModel<Guid?> PrimaryContact { get; set; }
        /// <summary>
        /// This property represents Priority.
        /// </summary>
        public IdentityModel<Guid?> Priority { get; set; }
        /// <summary>
        /// This property represents Probability.
        /// </summary>
        public Nullable<decimal> Probability { get; set; }
        /// <summary>
        /// This property represents Product.
        /// </summary>
        public IdentityModel<Guid?> Product { get; set; }
        /// <summary>
        /// This property represents Request.
        /// </summary>
        public IdentityModel<Guid?> Request { get; set; }
        /// <summary>
        /// This property represents RevenueForecast.
        /// </summary>
        public Nullable<decimal> RevenueForecast { get; set; }
        /// <summary>
        /// This property represents RevisedClose.
        /// </summary>
        public Nullable<DateTime> RevisedClose { get; set; }
        /// <summary>
        /// This property represents SalesRep.
        /// </summary>
        public IdentityModel<Guid?> SalesRep { get; set; }
        /// <summary>
        /// This property represents StaffingWorkgroup.
        /// </summary>
        public IdentityModel<Guid> StaffingWorkgroup { get; set; }
        /// <summary>
        /// This property represents Status.
        /// </summary>
        public IdentityModel<Guid?> Status { get; set; }
        /// <summary>
        /// This property represents Type.
        /// </summary>
        public IdentityModel<Guid?> Type { get; set; }
        /// <summary>
        /// This property represents UpdatedBy.
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }
        /// <summary>
        /// This property represents UpdatedOn.
        /// </summary>
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        /// This property represents AvailableToResources.
        /// </summary>
        public IList<IdentityModel<Guid>> AvailableToResources { get; set; } = new List<IdentityModel<Guid>>();

        /// <summary>
        /// This property represents Competitors.
        /// </summary>
        public IList<IdentityModel<Guid>> Competitors { get; set; } = new List<IdentityModel<Guid>>();

        /// <summary>
        /// This property represents Status Histories.
        /// </summary>
        public IList<OpportunitySalesStatusHistoryModel> StatusHistories { get; set; } = new List<OpportunitySalesStatusHistoryModel>();

        /// <summary>
        /// This property represents Sales Teams.
        /// </summary>
        public IList<IdentityModel<Guid>> SalesTeams { get; set; } = new List<IdentityModel<Guid>>();
    }
}
