/*
 * Builds SQL Server query text for reading projects; it executes nothing and only returns strings
 * for a caller to run with parameters it binds itself. Each builder picks fragments from constants
 * or from an IProjectFilter and substitutes them into numbered placeholders in a template through
 * string.Format. The project batch puts the accessible project ids into a temporary table. It then
 * returns the project rows, editors, viewers and portfolio memberships, each limited by that
 * table. RelatedProjectDTO has one property for each column alias of the associated-projects
 * query.
 */
using System;
using Csla;

namespace Albezo.BusinessServices.Repositories.Project
{
    /// <summary>
    /// Keeps no state besides constants, so one instance can serve any number of calls. Because
    /// every template passes through string.Format, any literal brace added to the SQL must be
    /// doubled, or formatting throws a FormatException.
    /// </summary>
    public class ProjectQueryProvider : IProjectQueryProvider
    {
        /// <summary>
        /// Uses the alias p, so it is valid in both places where the project batch substitutes it:
        /// after the insert into the temporary table and after the main project select.
        /// </summary>
        private const string DefaultOrder = "ORDER BY p.Name";

        private const string RetrievalQueryAssociatedProjects =
            @"
            SELECT proj.ProjectId 'ProjectId',
            proj.Name 'Name',
            proj.ProjectValue 'Value',
            proj.Currency 'CurrencyId',
            cur.[Description] 'CurrencyName',
            proj.CustomerId 'CustomerId',
            cus.Name 'CustomerName',
            proj.ProjectStatus 'StatusId',
            ps.[Description] 'StatusName',	
            proj.PlannedFinish 'PlannedFinish',
            proj.PlannedStart 'PlannedStart',
            proj.Billable 'Billable',
            eng.EngagementId 'ContractId',
            eng.Name 'ContractName',
            mm.ResourceId 'ManagerId',
            r.Name 'ManagerName'

            FROM Project proj WITH (NOLOCK)
            INNER JOIN Engagement eng WITH (NOLOCK) ON proj.EngagementId = eng.EngagementId
            INNER JOIN Customer cus WITH (NOLOCK) ON proj.CustomerId = cus.CustomerId
            INNER JOIN CurrencyDescription cur WITH (NOLOCK) ON proj.Currency = cur.Code
            INNER JOIN ManageMember mm WITH (NOLOCK) ON proj.ProjectId = mm.ProjectId
            INNER JOIN Resources r WITH (NOLOCK) ON mm.ResourceId = r.ResourceId
            LEFT JOIN ProjectStatus ps WITH (NOLOCK) ON proj.ProjectStatus = ps.Code
            INNER JOIN AccessCheck_Project ap WITH (NOLOCK) ON proj.ProjectId = ap.ProjectID
            AND ap.ResourceID = @LoggedInUserId
            AND ap.Accessible = 0x01
            {0}

            WHERE proj.Deleted = 0x0
            {1}
            {2}
            ORDER BY proj.PlannedFinish DESC, Name";

        private const string RetrievalQueryAssociatedProjectsJoinRequest =
            @"
INNER JOIN RequestEntity re WITH (NOLOCK)
    ON re.RequestId = @EntityId
        AND re.EntityId = proj.ProjectId
        AND re.RequestEntityType = 'P'
        AND re.Action = 'C'";

        private const string RetrievalQueryAssociatedProjectsWhereContract = "AND proj.EngagementId = @EntityId";

        private const string RetrievalQueryAssociatedProjectsWhereCustomer = "AND proj.CustomerId = @EntityId";

        private const string RetrievalQueryAssociatedProjectsWhereOpportunity = "AND proj.OpportunityId = @EntityId";

        private const string RetrievalQueryDataForConversionToFte = @"
            SELECT
                CASE WHEN ISNULL(p.ConversionToDay, 0) = 0 THEN
                    (SELECT ConversionToDay FROM ServerSettings WITH (NOLOCK) WHERE ConversionToDay > 0)
                ELSE
                    p.ConversionToDay
                END ConversionToDay,
                p.WorkingDays as NumberOfWorkingDays
            FROM
                Project p WITH (NOLOCK)
            WHERE
                p.ProjectId = @ProjectId";

        /// <summary>
        /// A single batch with six slots. Slots {3} and {5} each appear twice, so their fragments
        /// must be valid both in the insert and in the main select. The batch returns four result
        /// sets in this order: projects, editors, viewers and portfolio members. All of them join
        /// #AccessibleProjects, so the filter in {4} runs once, in the insert, and the later
        /// selects inherit it. The primary key on the temporary table requires distinct ids from
        /// the insert. The editor query begins with WITH, so the statement before it must keep its
        /// closing semicolon. The table is dropped at the end.
        /// </summary>
        private const string RetrievalQueryProjects =
@"
{0}

DECLARE @UnitUsed AS VARCHAR(1);

DECLARE @RestrictProjectRequest BIT;

SELECT @RestrictProjectRequest = RestrictProjectRequest
FROM ServerSettings WITH(NOLOCK);

SELECT @UnitUsed = dbo.F_GetEntityUnitUsedByResource(@LoggedInUserId, 'PRJ');

CREATE TABLE #AccessibleProjects
(ProjectId UNIQUEIDENTIFIER
 PRIMARY KEY
);

{1}

INSERT INTO #AccessibleProjects(ProjectId)
       SELECT {2} p.ProjectId
       FROM Project p WITH(NOLOCK)
       
            {3}
            INNER JOIN AccessCheck_Project ac WITH(NOLOCK) ON ac.ProjectId = p.ProjectId
                                                              AND ac.ResourceID = @LoggedInUserId
                                                              AND ac.Accessible = 0x1
            INNER JOIN Customer c WITH(NOLOCK) ON c.CustomerId = p.CustomerId
            INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId
            LEFT JOIN Contact co WITH(NOLOCK) ON p.ProjectContactId = co.ContactId
       WHERE p.Deleted = 0x0
        {4}
        {5};

SELECT p.CustomerId, 
       p.EngagementId, 
       p.ProjectId, 
       p.[Name] AS [Name], 
       p.[Description] AS [Description], 
       p.UserDefinedProjectId, 
       p.Billable, 
       p.AllowExpenseOveride AS AllowExpenseOverride, 
       p.ProjectType AS [Type], 
       p.ProjectStatus AS [Status], 
       p.BaselineStart, 
       p.BaselineFinish, 
       p.BaselineHours BaselineHours, 
       @UnitUsed AS PNDUnitType, 
       p.PlannedStart, 
       p.PlannedFinish, 
       p.PlannedDays, 
       p.PlannedFTE AS PlannedFTE, 
       p.PlannedHours, 
       p.ActualStart, 
       p.ActualFinish, 
       p.ActualHours ActualHours, 
       p.LabourBudget, 
       p.ExpenseBudget, 
       p.OtherExpenseBudget, 
       p.FirstStatus AS FirstStatus, 
       p.StatusFrequency, 
       p.MSP_ProjectID AS MSPProjectId,
       p.CreatedOn, 
       p.CreatedBy, 
       p.UpdatedOn, 
       p.UpdatedBy, 
       p.Deleted, 
       p.AllowTransfer, 
       p.RRChg AS RevenueRecognitionTimeAndExpenseBased, 
       p.RRExpChg AS RevenueRecognitionExpenseBased, 
       p.RevTentExp AS RevenueRecognitionTentativeExpense, 
       p.RevRecExp AS RevenueRecognitionExpense, 
       p.RevPrev AS PreviousRevenueRecognition, 
       p.RevPrevDate AS PreviousRevenueRecognitionDate, 
       p.RevTent AS RevenueRecognitionTentative, 
       p.RevRec AS RevenueRecognition, 
       p.RevRecDate AS RevenueRecognitionDate, 
       p.RevAdj AS RevenueRecognitionAdjustment, 
       p.RevAdjTime AS RevenueRecognitionTimeAdjustment, 
       p.RevAdjExp AS RevenueRecognitionExpenseAdjustment, 
       p.SecondLevelApproval, 
       p.SecondLevelApprovalId, 
       p.AltSecondLevelApprovalId, 
       p.AlternateName, 
       p.ProjectContactId, 
       p.BillingContactId, 
       p.DisplayMSP_WBS AS DisplayMSPWBS, 
       p.CPProjectType, 
       p.ProjectValue, 
       p.Currency, 
       curr.[Description] AS CurrencyDescription, 
       p.DelegateTimeApproverId AS DelegateTimeApprovalId, 
       p.DelegateAltTimeApproverId AS DelegateAltTimeApprovalId, 
       p.TimeApprovalDelegated, 
       p.AltTimeApproverDelegated AS AltTimeApprovalDelegated, 
       p.WorkPerformedFor AS WorkPerformedForId, 
       p.AvailToGuest, 
       p.RollupForecastStart, 
       p.RollupForecastFinish, 
       p.RollupRemainingHours RollupRemainingHours, 
       p.OpportunityId, 
       p.AllowTaskExpenses, 
       p.Phase, 
       p.RollupLastDate, 
       p.ProjectAllocation, 
       p.ProposedPhase, 
       p.CoMgrAssignSumTask AS AllowEditorAssignSummaryTask, 
       p.CoMgrAddNewTask AS AllowEditorAddNewTask, 
       p.CoMgrDeleteTask AS AllowEditorDeleteTask, 
       p.SumMgrEditTask AS AllowSummaryTskMgrEditTask, 
       p.SumMgrAddNewTask AS AllowSummaryTskMgrCreateTask, 
       p.SumMgrDeleteTask AS AllowSummaryTskMgrDeleteTask, 
       p.CostCenterId, 
       p.AllowCreateSubProject, 
       p.IncludePlannedInRollup, 
       p.InheritProjectManager,
       CASE
           WHEN @RestrictProjectRequest = 0x0
           THEN CAST(0 AS BIT)
           ELSE p.DisableRequestRestriction
       END DisableRequestRestriction, 
       p.AllowCoMgrSaveBaselines AS AllowEditorSaveBaselines, 
       p.AllowSumMgrSaveBaselines AS AllowSummaryTskMgrSaveBaselines, 
       p.CPRowID, 
       p.CriticalPath, 
       c.name AS CustomerName, 
       c.AlternateName AS CustomerAlternateName, 
       e.name AS EngagementName, 
       e.AlternateName AS EngagementAlternateName, 
       pt.[Description] TypeDescription, 
       ps.[Description] StatusDescription, 
       createdBy.Name CreatedByName, 
       createdBy.AlternateName CreatedByAlternateName, 
       updatedBy.Name UpdatedByName, 
       updatedBy.AlternateName UpdatedByAlternateName, 
       SecondLevelApprover.Name SecondLevelApprovalName, 
       AltSecondLevelApprover.Name AltSecondLevelApprovalName, 
       AltSecondLevelApprover.AlternateName AltSecondLevelApprovalAlternateName, 
       DelegateTimeApprover.Name DelegateTimeApprovalName, 
       DelegateTimeApprover.AlternateName DelegateTimeApprovalAlternateName, 
       DelegateAltTimeApprover.Name DelegateAltTimeApprovalName, 
       DelegateAltTimeApprover.AlternateName DelegateAltTimeApprovalAlternateName, 
       ProjectContact.Name AS ProjectContactName, 
       bc.Name AS BillingContactName, 
       cc.name AS CostCenterName, 
       e.AllowPrjMgrBillCont AS AllowProjectManagerBillContact, 
       e.AllowProjectOveride AS AllowProjectOverride, 
       m.ResourceId AS ManagerId, 
       Manager.Name ManagerName, 
       Manager.AlternateName ManagerAlternateName, 
       ph.[Description] AS PhaseDescription, 
       ph2.[Description] ProposedPhaseDescription, 
       pfo.FPBillingOfficeId, 
       pfbo.[Description] AS FPBillingOfficeDescription, 
       e.EnableProjectTimeApproval, 
       Opportunity.Name AS OpportunityName, 
       Opportunity.AlternateName AS OpportunityAlternateName, 
       Opportunity.AwardedToCompetitorId, 
       b.BudgetId, 
       b.BudgetName, 
       b.AllowEditToAll, 
       b.AvailableToAll, 
       wp.Name WorkPerformedForName, 
       wp.AlternateName AS WorkPerformedForAlternateName, 
       cd.[Description] AS CPProjectTypeDescription, 
       p.BaselineDays BaselineDays, 
       p.BaselineFTE BaselineFTE, 
       p.ActualDays ActualDays, 
       p.ActualFTE ActualFTE, 
       p.RollupRemainingDays RollupRemainingDays, 
       p.RollupRemainingFTE RollupRemainingFTE, 
       bo.ForceProjectStatus StatusRequired, 
       SecondLevelApprover.AlternateName SecondLevelApprovalAlternateName, 
       AltSecondLevelApprover.AlternateName AltSecondLevelApprovalAlternateName, 
       wp.AlternateName WorkPerformedForAlternateName, 
       p.RestrictTimePlannedDates, 
       p.RestrictTimePlannedEfforts, 
       p.RestrictTaskPlannedDates, 
       p.RestrictTaskPlannedEfforts, 
       p.RestrictTaskAssignmentPlannedDates, 
       p.RestrictTaskAssignmentPlannedEfforts, 
       p.ServiceSchedulerEnabled,
       CASE
           WHEN e.AllowPrjResourceRequest = 0x01
                AND bo.RestrictTaskAssignments = 0x01
           THEN CAST(1 AS BIT)
           ELSE CAST(0 AS BIT)
       END ProjectTeamEnabled, 
       p.PPWorkspaceId, 
       p.PPWorkspaceLink, 
       p.SyncProjectPlace, 
       r.RequestId AS OriginatingRequestId, 
       r.RequestNum AS OriginatingRequestNumber
FROM Project p WITH(NOLOCK)
     {3}
     INNER JOIN #AccessibleProjects ac ON ac.ProjectId = p.ProjectId
     INNER JOIN Customer c WITH(NOLOCK) ON c.CustomerId = p.CustomerId
     INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId
     INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON e.BillingOfficeID = bo.BillingOfficeID
     LEFT OUTER JOIN ProjectType pt WITH(NOLOCK) ON p.ProjectType = pt.Code
     LEFT OUTER JOIN ProjectStatus ps WITH(NOLOCK) ON p.ProjectStatus = ps.Code
     LEFT OUTER JOIN Resources createdBy WITH(NOLOCK) ON p.createdBy = createdBy.ResourceId
     LEFT OUTER JOIN Resources updatedBy WITH(NOLOCK) ON p.updatedBy = updatedBy.ResourceId
     LEFT OUTER JOIN Resources SecondLevelApprover WITH(NOLOCK) ON p.SecondLevelApprovalId = SecondLevelApprover.ResourceId
     LEFT OUTER JOIN Resources AltSecondLevelApprover WITH(NOLOCK) ON p.AltSecondLevelApprovalId = AltSecondLevelApprover.ResourceId
     LEFT OUTER JOIN Resources DelegateTimeApprover WITH(NOLOCK) ON p.DelegateTimeApproverId = DelegateTimeApprover.ResourceId
     LEFT OUTER JOIN Resources DelegateAltTimeApprover WITH(NOLOCK) ON p.DelegateAltTimeApproverId = DelegateAltTimeApprover.ResourceId
     LEFT OUTER JOIN Contact ProjectContact WITH(NOLOCK) ON p.ProjectContactId = ProjectContact.ContactId
     LEFT OUTER JOIN Contact bc WITH(NOLOCK) ON p.BillingContactId = bc.ContactId
     LEFT OUTER JOIN Opportunity WITH(NOLOCK) ON p.OpportunityId = Opportunity.OpportunityId
     LEFT OUTER JOIN CostCenters cc WITH(NOLOCK) ON cc.CostCenter = p.CostCenterId
     INNER JOIN ManageMember m WITH(NOLOCK) ON p.ProjectId = m.ProjectId
     LEFT OUTER JOIN Resources Manager WITH(NOLOCK) ON m.ResourceId = Manager.ResourceId
     LEFT OUTER JOIN ProjectPhase ph WITH(NOLOCK) ON p.Phase = ph.Code
                                                     AND ph.Deleted = 0x0
     LEFT OUTER JOIN ProjectPhase ph2 WITH(NOLOCK) ON p.ProposedPhase = ph2.Code
                                                      AND ph2.Deleted = 0x0
     LEFT OUTER JOIN Budget b WITH(NOLOCK) ON b.projectId = p.projectId
                                              AND b.deleted = 0x0
     LEFT OUTER JOIN Customer wp WITH(NOLOCK) ON p.WorkPerformedFor = wp.CustomerId
     LEFT OUTER JOIN CodeDetail cd WITH(NOLOCK) ON p.cpProjectType = cd.CodeDetail
     LEFT JOIN ProjectFiscalOffice pfo WITH(NOLOCK) ON pfo.ProjectId = p.ProjectId
     LEFT JOIN BillingOffice pfbo WITH(NOLOCK) ON pfbo.BillingOfficeId = pfo.FPBillingOfficeId
     LEFT JOIN CurrencyDescription curr WITH(NOLOCK) ON curr.Code = p.Currency
     LEFT OUTER JOIN RequestEntity re WITH(NOLOCK) ON re.EntityId = p.ProjectId
                                                      AND UPPER(re.ACTION) = 'C'
                                                      AND UPPER(re.RequestEntityType) = 'P'
     LEFT OUTER JOIN Request r WITH(NOLOCK) ON r.RequestId = re.RequestId
WHERE p.Deleted = 0x0
{5};

--Editors
WITH CTE(ProjectId, 
         ResourceId)
     AS (SELECT p.ProjectId, 
                wm.ResourceId
         FROM Engagement e WITH(NOLOCK)
              INNER JOIN Project p WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                   AND p.Deleted = 0x0
              INNER JOIN #AccessibleProjects ac ON ac.ProjectId = p.ProjectId
              INNER JOIN BoComanageres bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
              INNER JOIN WorkGroupMember wm WITH(NOLOCK) ON wm.resourceid = bo.Resourceid
                                                            AND wm.Historical = 0x0
         WHERE e.Deleted = 0x0
         UNION
         SELECT p.ProjectId, 
                wm.ResourceId
         FROM Engagement E WITH(NOLOCK)
              INNER JOIN Project p WITH(NOLOCK) ON p.EngagementId = e.EngagementId
                                                   AND p.Deleted = 0x0
              INNER JOIN #AccessibleProjects ac ON ac.ProjectId = p.ProjectId
              INNER JOIN BOComanageWkgrp BOW WITH(NOLOCK) ON BOW.BillingOfficeId = E.BillingOfficeId
              INNER JOIN WorkGroupMember WM WITH(NOLOCK) ON WM.WorkGroupId = BOW.WorkGroupId
                                                            AND WM.historical = 0x0
         WHERE e.Deleted = 0x0
         UNION
         SELECT ac.ProjectId, 
                pcm.ResourceId
         FROM ProjectComanageMember pcm WITH(NOLOCK)
              INNER JOIN #AccessibleProjects ac ON ac.ProjectId = pcm.ProjectId
              INNER JOIN WorkGroupMember wm WITH(NOLOCK) ON wm.ResourceId = pcm.ResourceId
                                                            AND wm.Historical = 0x0)
     SELECT CTE.ProjectId, 
            r.ResourceId AS Id, 
            r.Name, 
            r.AlternateName
     FROM CTE
          INNER JOIN Resources r WITH(NOLOCK) ON CTE.ResourceId = r.ResourceId
          INNER JOIN dbo.FT_GetResourcesByFeatures('MTK') mtk ON mtk.ResourceId = R.ResourceId
     WHERE r.Deleted = 0x0
     ORDER BY r.Name;

-- viewers
SELECT pat.ProjectId, 
       r.ResourceId AS Id, 
       r.Name, 
       r.AlternateName
FROM Resources r WITH(NOLOCK)
     INNER JOIN dbo.FT_GetResourcesByFeatures('VPJ,EPJ') ft ON r.ResourceId = ft.ResourceId
     INNER JOIN ProjectAvailableto pat WITH(NOLOCK) ON pat.ResourceId = r.ResourceId
     INNER JOIN #AccessibleProjects ac ON ac.ProjectId = pat.ProjectId
WHERE r.Deleted = 0x0
ORDER BY r.Name;

--Portfolio members
SELECT i.PortfolioitemId AS ProjectId, 
       p.PortfolioId AS Id, 
       p.[Name] AS [Name]
FROM PortfolioItems i WITH(NOLOCK)
     INNER JOIN Portfolio p WITH(NOLOCK) ON p.PortfolioId = i.PortfolioId
                                            AND p.Deleted = 0x0
     INNER JOIN Resources r WITH(NOLOCK) ON p.Createdby = r.ResourceId
     INNER JOIN PortfolioCategory pc WITH(NOLOCK) ON pc.PortfolioCategoryId = p.PortfolioCategoryId
     INNER JOIN #AccessibleProjects ac ON ac.ProjectId = i.PortfolioItemId
     INNER JOIN AccessCheck_Portfolio acp ON acp.PortfolioId = p.PortfolioId
WHERE i.deleted = 0x0
      AND acp.ResourceID = @LoggedInUserId
      AND acp.Accessible = 0x1;

DROP TABLE #AccessibleProjects;
";
        /// <summary>
        /// Fills the batch placeholders from the filter. When IntersectMyProjects is true, the
        /// recent-access fetch is left out and the my-projects join is used. Otherwise the
        /// recent-access join is keyed on p.ProjectId.
        /// </summary>
        public string GetRetrievalProjectsQuery(IProjectFilter filter)
        {
            // A null filter is rejected up front, because every placeholder below reads from it.
            if (filter == null)
            {
                throw new ArgumentNullException(nameof(filter));
            }

            // Ordering depends on the flags. Recent-item order is used only when IntersectRecent
            // is true and IntersectMyProjects is false. Any other combination, such as both flags
            // true, falls back to DefaultOrder. Whatever GetTopRecords returns is placed right
            // after SELECT in the insert, so it limits only which ids enter the temporary table.
            return string.Format(
                RetrievalQueryProjects,
                filter.GetServerSettingsQuery(),
                filter.IntersectMyProjects
                    ? string.Empty
                    : filter.GetRecentAccessFetch("PRJ"),
                filter.GetTopRecords(),
                filter.IntersectMyProjects
                    ? filter.GetMyProjectsJoin()
                    : filter.GetRecentAccessJoin("p.ProjectId"),
                filter.GetFilterSql(),
                filter.IntersectMyProjects || !filter.IntersectRecent
                    ? DefaultOrder
                    : filter.GetRecentItemOrder());
        }

        /// <summary>
        /// Chooses the join, filter and status fragments for the related entity type and formats
        /// them into the associated-projects template. Unchanged slots stay empty strings, so their
        /// placeholders simply disappear from the SQL.
        /// </summary>
        public string GetRetrievalQueryAssociatedProjects(global::Albezo.BusinessServices.Project.RelatedProjectEntityType entityType)
        {
            string joinClause = string.Empty;
            string whereClause = string.Empty;
            // The status filter is on by default, so the caller must bind @ProjectStatusCode for
            // Customer, Contract and Opportunity lookups.
            string projectStatusClause = "AND proj.ProjectStatus = @ProjectStatusCode";

            // Trace for Contract: the join stays empty and the WHERE becomes "proj.Deleted = 0x0
            // AND proj.EngagementId = @EntityId AND proj.ProjectStatus = @ProjectStatusCode".
            // Results are then ordered by PlannedFinish descending, then by Name.
            switch (entityType)
            {
                case global::Albezo.BusinessServices.Project.RelatedProjectEntityType.Customer:
                    whereClause = RetrievalQueryAssociatedProjectsWhereCustomer;
                    break;
                case global::Albezo.BusinessServices.Project.RelatedProjectEntityType.Contract:
                    whereClause = RetrievalQueryAssociatedProjectsWhereContract;
                    break;
                case global::Albezo.BusinessServices.Project.RelatedProjectEntityType.Opportunity:
                    whereClause = RetrievalQueryAssociatedProjectsWhereOpportunity;
                    break;
                // Request lookups add a join instead of a WHERE filter and drop the status filter,
                // so projects in any status linked to the request are returned.
                case global::Albezo.BusinessServices.Project.RelatedProjectEntityType.Request:
                    projectStatusClause = string.Empty;
                    joinClause = RetrievalQueryAssociatedProjectsJoinRequest;
                    break;
                // Any other entity type yields an empty string rather than SQL, so callers must
                // check for empty before executing.
                default:
                    return string.Empty;
            }

            // Placeholder order matters: the join goes into {0} before WHERE, and the entity and
            // status filters go into {1} and {2} after "proj.Deleted = 0x0", each starting with
            // AND.
            return string.Format(
                RetrievalQueryAssociatedProjects,
                joinClause,
                whereClause,
                projectStatusClause);
        }

        public string GetRetrievalQueryDataForConversionToFTE()
        {
            return RetrievalQueryDataForConversionToFte;
        }
    }

    /// <summary>
    /// Each property matches one column alias of the associated-projects query, for example Value
    /// for ProjectValue, ContractId for EngagementId and ManagerId for the ManageMember resource.
    /// Renaming a property therefore also requires changing the alias in that query.
    /// </summary>
    public class RelatedProjectDTO
    {
        public bool Billable { get; set; }

        public Guid ContractId { get; set; }

        public string ContractName { get; set; }

        public string CurrencyId { get; set; }

        public string CurrencyName { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid ManagerId { get; set; }

        public string ManagerName { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// SmartDate comes from Csla and can represent an empty date as well as a real one, which
        /// suits planned dates that may be unset in the source row.
        /// </summary>
        public SmartDate PlannedFinish { get; set; }

        public SmartDate PlannedStart { get; set; }
        
        public Guid ProjectId { get; set; }

        /// <summary>
        /// StatusId and StatusName come from the project status code and a LEFT JOIN on
        /// ProjectStatus, so StatusName can be null when the code has no matching description.
        /// </summary>
        public string StatusId { get; set; }

        public string StatusName { get; set; }

        /// <summary>
        /// Filled from ProjectValue, and its currency is given by CurrencyId and CurrencyName from
        /// the same row.
        /// </summary>
        public decimal Value { get; set; }
    }
}
