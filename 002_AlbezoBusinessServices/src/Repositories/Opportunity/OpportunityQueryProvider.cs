/*
 * Assembles one SQL batch that returns opportunities and their related data for the logged-in
 * user. The batch first fills the temporary table #AccessibleOpportunities with the ids of
 * opportunities that are not deleted, pass the access check for @LoggedInUserId and match the
 * caller's filters. Every later SELECT, including the attachments query from the knowledge items
 * provider, joins to that table, and the table is dropped last. The result sets come back in a
 * fixed order: opportunity rows, members, sales team, competitors, status history, then
 * attachments, so a reader must consume them in that order.
 */
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;
    using Albezo.BusinessServices.Repositories.KnowledgeManagement;

    public class OpportunityQueryProvider : IOpportunityQueryProvider
    {
        /// <summary>
        /// Ends after the column name, so it is not a complete join condition on its own; it forms
        /// valid SQL only once a comparison follows it in the attachments query built from it.
        /// </summary>
        private const string AttachmentsAccessibleInnerJoin = @"INNER JOIN #AccessibleOpportunities ao ON ao.OpportunityId ";

        /// <summary>
        /// Used when the filter does not intersect with recent items; it names the op and c
        /// aliases, which both the insert and the main SELECT define, because the ordering is
        /// placed in both.
        /// </summary>
        private const string DefaultOrder = "ORDER BY op.[Name], c.[Name] ";

        /// <summary>
        /// Composite format string: {0} server settings, {1} recent-access fetch, {2} text between
        /// SELECT and the column, {3} recent-access join, {4} entity restriction, {5} filter
        /// clauses, {6} ordering, {7} attachments. {3} and {6} appear twice, so the ids the insert
        /// picks, including any row limit at {2}, and the rows returned follow the same joins and
        /// order. The PRIMARY KEY rejects a second row for one id, so the joins in the insert must
        /// give at most one row per opportunity. Any literal brace added here must be doubled.
        /// </summary>
        private const string RetrievalOpportunitiesQuery = @"
{0}

CREATE TABLE #AccessibleOpportunities (OpportunityId UNIQUEIDENTIFIER PRIMARY KEY);

{1};

INSERT INTO #AccessibleOpportunities(OpportunityId)
SELECT {2} op.OpportunityId
FROM Opportunity op WITH (NOLOCK)
    {3}
    INNER JOIN AccessCheck_Opportunity ac WITH(NOLOCK) ON ac.OpportunityId = op.OpportunityId
                                                    AND ac.ResourceId = @LoggedInUserId
                                                    AND ac.Accessible = 0x1
    INNER JOIN Customer c WITH (NOLOCK) ON c.CustomerId = op.CustomerId
    LEFT OUTER JOIN Contact co WITH (NOLOCK) ON op.PrimaryContactId = co.ContactId
    INNER JOIN Resources sal WITH (NOLOCK) ON op.SalesRepId = sal.ResourceId
    {4}
WHERE op.Deleted = 0x0
{5}
{6};

SELECT  op.OpportunityId,
        ISNULL(op.AlternateName, '') AlternateName,
        op.[Name],
        op.ActualClose,
        op.AvailableToAll,
        op.AwardedToCompetitorId,
        ISNULL(comp.[Name], '') AwardedToCompetitorName,
        op.BillingOfficeId,
        ISNULL(bo.[Description], '') BillingOfficeName,
        ISNULL(op.BillingType, '') BillingTypeId,
        ISNULL(t.[Description], '') BillingTypeName,
        op.CampaignId,
        ISNULL(ca.[Name], '') CampaignName,
        op.CostCenterId,
        ISNULL(cc.[Name], '') CostCenterName, 
        op.CreatedBy CreatedById,
        ISNULL(cb.AlternateName, '') CreatedByAlternateName,
        cb.[Name] CreatedByName,
        op.CreatedOn,
        op.CustomerId,
        ISNULL(c.AlternateName, '') CustomerAlternateName,
        c.[Name] CustomerName,
        ISNULL(op.[Description], '') [Description],
        '' Details,
        op.FPBillingOfficeId,
        ISNULL(fbo.[Description], '') FPBillingOfficeName,
        '' HistoryComment,
        op.IncludeInForecast,
        op.InitialClose,
        op.LockBudget,
        ISNULL(op.OpportunityCurrency, '') CurrencyId,
        ISNULL(cd.[Description], '') CurrencyName,
        op.OpportunityPriority PriorityId,
        ISNULL(rp.[Description], '') PriorityName,
        op.OpportunityType OpportunityTypeId,
        ISNULL( ot.[Description], '') OpportunityTypeName,
        ISNULL(op.OutcomeDescription, '') OutcomeDescription,
        op.OutcomeLost,
        op.OutcomeNoDecision,
        op.OutcomeOther,
        op.OutcomeWon,
        op.PrimaryContactId,
        ISNULL(co.[Name], '') PrimaryContactName, 
        op.Probability,
        op.Product ProductId,
        ISNULL(p.ProductName, '') ProductName,
        r.RequestId,
        ISNULL(r.RequestNum, '') RequestNumber,
        op.RevenueForecast,
        op.RevisedClose,
        op.SalesRepId SalesRepresentativeId,
        ISNULL(sal.AlternateName, '') SalesRepresentativeAlternateName,
        sal.[Name] SalesRepresentativeName,
        op.StaffingWorkgroupId,
        ISNULL(w.AlternateName, '') StaffingWorkgroupAlternateName,
        w.[Name] StaffingWorkgroupName,
        op.[Status] StatusId,
        ISNULL(os.[Description], '') StatusName,
        op.UpdatedBy UpdatedById,
        ISNULL(ub.AlternateName, '') UpdatedByAlternateName,
        ISNULL(ub.[Name], '') UpdatedByName,
        op.UpdatedOn
FROM #AccessibleOpportunities ac 
    INNER JOIN Opportunity op WITH (NOLOCK) ON op.OpportunityId = ac.OpportunityId
    {3}
    INNER JOIN Customer c WITH (NOLOCK) ON (op.CustomerID = c.CustomerId)
    LEFT OUTER JOIN CurrencyDescription cd WITH (NOLOCK) ON op.OpportunityCurrency = cd.Code
    INNER JOIN Resources sal WITH (NOLOCK) ON op.SalesRepId = sal.ResourceId
    INNER JOIN Workgroup w WITH (NOLOCK) ON op.StaffingWorkgroupId = w.WorkgroupId
    INNER JOIN Resources cb WITH (NOLOCK) ON op.CreatedBy = cb.ResourceId
    LEFT OUTER JOIN OpportunityStatus os WITH (NOLOCK) ON op.Status = os.Code
    LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON op.UpdatedBy = ub.ResourceId
    LEFT OUTER JOIN RequestEntity re WITH (NOLOCK) ON op.OpportunityId = re.EntityId
    LEFT OUTER JOIN Request r WITH (NOLOCK) ON re.RequestId = r.RequestId 
    LEFT OUTER JOIN BillingType t WITH (NOLOCK) ON op.BillingType = t.Code
    LEFT OUTER JOIN Contact co WITH (NOLOCK) ON op.PrimaryContactId = co.ContactId
    LEFT OUTER JOIN Campaign ca WITH (NOLOCK) ON op.CampaignId = ca.CampaignId
    LEFT OUTER JOIN OpportunityType ot WITH (NOLOCK) ON op.OpportunityType = ot.Code
    LEFT OUTER JOIN Competitors comp WITH (NOLOCK) ON op.AwardedToCompetitorId = comp.CompetitorId
    LEFT OUTER JOIN BillingOffice bo WITH (NOLOCK) ON op.BillingOfficeId = bo.BillingOfficeId
    LEFT OUTER JOIN BillingOffice fbo WITH (NOLOCK) ON fbo.BillingOfficeId = op.FPBillingOfficeId
    LEFT OUTER JOIN RequestPriority rp WITH (NOLOCK) ON op.OpportunityPriority = rp.Code
    LEFT OUTER JOIN CostCenters cc WITH (NOLOCK) ON op.CostCenterId = cc.CostCenter
    LEFT OUTER JOIN Product p WITH (NOLOCK) ON p.ProductId = op.Product 
    {6};

SELECT  om.OpportunityId,
        om.ResourceId Id,
        r.[Name],
        r.AlternateName
FROM #AccessibleOpportunities ao
    INNER JOIN OpportunityMembers om WITH (NOLOCK) ON ao.OpportunityId = om.OpportunityId
    INNER JOIN Resources r WITH (NOLOCK) ON om.ResourceId = r.ResourceId
ORDER BY r.[Name];

SELECT  ost.OpportunityId,
        ost.ResourceId Id,
        r.[Name],
        r.AlternateName
FROM #AccessibleOpportunities ao
    INNER JOIN OpportunitySalesTeam ost WITH (NOLOCK) ON ao.OpportunityId = ost.OpportunityId
    INNER JOIN Resources r WITH (NOLOCK) ON ost.ResourceId = r.ResourceId
ORDER BY r.[Name];

SELECT  oc.OpportunityId,
        oc.CompetitorId Id,
        c.[Name]
FROM #AccessibleOpportunities ao
    INNER JOIN OpportunityCompetitors oc WITH (NOLOCK) ON ao.OpportunityId = oc.OpportunityId
    INNER JOIN Competitors c WITH (NOLOCK) ON oc.CompetitorId = c.CompetitorId
WHERE   c.Deleted = 0x00
ORDER BY c.[Name];

SELECT  oh.OpportunityId,
        oh.ChangeDate,
        oh.ChangedBy ChangedById,
        r.[Name] ChangedByName,
        r.AlternateName ChangedByAlternateName,
        oh.OpportunityStatusHistoryId,
        oh.Probability,
        oh.[Status] StatusId,
        os.[Description] StatusName
FROM #AccessibleOpportunities ao
    INNER JOIN OpportunityStatusHistory oh WITH (NOLOCK) ON ao.OpportunityId = oh.OpportunityId
    INNER JOIN Resources r  WITH (NOLOCK) ON oh.ChangedBy = r.ResourceId
    INNER JOIN OpportunityStatus os  WITH (NOLOCK) ON oh.[Status] = os.Code
ORDER BY oh.ChangeDate;

{7};

DROP TABLE #AccessibleOpportunities
";

        /// <summary>
        /// Supplies the attachments SELECT placed at {7}, which runs before the temporary table is
        /// dropped so that it can join to it.
        /// </summary>
        private readonly IKnowledgeItemsQueryProvider _knowledgeManagementQueryProvider;

        public OpportunityQueryProvider(
            IKnowledgeItemsQueryProvider knowledgeManagementQueryProvider)
        {
            // A null provider is rejected here, so GetOpportunitiesQuery can call it without a
            // check.
            _knowledgeManagementQueryProvider = knowledgeManagementQueryProvider ?? throw new ArgumentNullException(nameof(knowledgeManagementQueryProvider));
        }

        public string GetOpportunitiesQuery(IOpportunityFilter opportunityFilter)
        {
            if (opportunityFilter == null)
            {
                throw new ArgumentNullException(nameof(opportunityFilter));
            }

            // Arguments fill the placeholders in the listed order; for example, with
            // IntersectRecent false, {6} becomes ORDER BY op.[Name], c.[Name] in both the insert
            // and the main SELECT, while true uses the filter's recent-item order. The entity
            // restriction at {4} lands before WHERE and the filter clauses at {5} after WHERE
            // op.Deleted = 0x0, and each fragment depends on that placement.
            return string.Format(
                RetrievalOpportunitiesQuery,
                opportunityFilter.GetServerSettingsQuery(),
                opportunityFilter.GetRecentAccessFetch(new[] { "OPP" }),
                opportunityFilter.GetTopRecords(),
                opportunityFilter.GetRecentAccessJoin("op.OpportunityId"),
                opportunityFilter.GetEntityRelatedQuery(),
                opportunityFilter.GetFilterSql(),
                opportunityFilter.IntersectRecent ? opportunityFilter.GetRecentItemOrder() : DefaultOrder,
                _knowledgeManagementQueryProvider.GetRetrievalAttachmentsQuery("Opportunity", AttachmentsAccessibleInnerJoin));
        }
    }
}
