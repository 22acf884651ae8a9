/*
 * Builds the SQL text that loads assigned opportunity services into the demand working table and
 * then restricts and flags those rows for the current resource. The insert text goes to the base
 * GetInsert together with two optional column names. The view text is a fixed DELETE driven by
 * AccessCheck_Opportunity, while the edit text bakes in feature literals through CheckFeature and
 * runs two UPDATEs in order on 'OPP' rows. Only rows whose opportunity is marked accessible and
 * whose sales rep has a ResourceWorkgroup row get a computed EditAccess; other rows keep the value
 * they already hold. @OppServiceCurrentUserWorkgroupId stays NULL when the user has no workgroup
 * row, so the MDO branch can then pass only through [~AccessibleWorkgroups].
 */
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    /// <summary>
    /// Opportunity demand service query provider
    /// </summary>
    public sealed class OpportunityService : DemandQueryBase, IDemandQuery
    {
        /// <summary>
        /// Holds the current user's feature codes, which CheckFeature reads each time EditAclQuery
        /// is built.
        /// </summary>
        private readonly ISet<string> _features;
        /// <summary>
        /// Column names passed to GetInsert with the insert text; this statement ends with
        /// CurrentFPDate and os.WorkingDays, which the calendar statement does not have.
        /// </summary>
        private readonly IEnumerable<string> _optionalColumns = new List<string> { "CurrentFPDate", "Duration" };

        #region Constructor

        /// <summary>
        /// Both the argument and its Features set are checked before the set is kept for later
        /// feature tests.
        /// </summary>
        public OpportunityService(DemandQueriesArgs args)
        {
            args.ArgumentIsNotNull(nameof(args));
            args.Features.ArgumentIsNotNull(nameof(args.Features));

            _features = args.Features;
        }

        #endregion

        #region Queries

        private const string InsertStatement = @"SELECT os.ResourceId, 
       r.Name, 
       dr.WorkgroupId, 
       w.Name, 
       r.PrimaryFunctionId, 
       ISNULL(f.Name, ''), 
       ISNULL(rl.ResourceLocationId, @NullId), 
       ISNULL(rl.Description, ''), 
       o.OpportunityId, 
       o.Name, 
       sc.[Type], 
       @Opportunity, 
       os.ServicesId, 
       ISNULL(br.Description, '') + ' - ' + CONVERT(VARCHAR(11), os.StartDate), 
       os.StartDate, 
       os.EndDate,
       CASE @PNDUnit
           WHEN 'H'
           THEN os.EstimatedHour
           WHEN 'D'
           THEN os.EstimatedDay
           ELSE os.EstimatedFTE
       END, 
       0 EstimatedHours, 
       @NullId, 
       '', 
       '', 
       @NullId, 
       '', 
       ISNULL(os.Comments, ''), 
       0x01 Entity_Billable, 
       0x00 Task_Billable, 
       sc.[Committed], 
       os.FunctionId, 
       ISNULL(fi.Name, ''), 
       0x00, 
       os.ConversionToDay, 
       NULL TaskId, 
       {0} EditAccess, 
       {0} DeleteAccess, 
       fp.StartDate CurrentFPDate, 
       os.WorkingDays
FROM [~DemandResources] dr WITH(NOLOCK)
     INNER JOIN OpportunityServices os WITH(NOLOCK) ON dr.ResourceId = os.ResourceId
     INNER JOIN Opportunity o WITH(NOLOCK) ON o.OpportunityId = os.OpportunityId
                                              AND o.Deleted = 0x0
                                              AND o.OutcomeLost <> 0x1
                                              AND o.OutcomeNoDecision <> 0x1
                                              AND o.OutcomeOther <> 0x1
                                              AND NOT EXISTS
(
    SELECT TOP 1 1
    FROM Engagement e WITH(NOLOCK)
    WHERE e.OpportunityId = o.OpportunityId
          AND e.Deleted = 0x0
)
     INNER JOIN Customer c WITH(NOLOCK) ON o.CustomerId = c.CustomerId
                                           AND c.Deleted = 0x0
                                           AND (@CustomerCriteriaExists = 0x0
                                                OR EXISTS
(
    SELECT TOP 1 1
    FROM @CustomerCriteria ccr
    WHERE c.CustomerId = ccr.Id
))
     INNER JOIN [Resources] r WITH(NOLOCK) ON r.ResourceId = dr.ResourceId
                                              AND r.Deleted = 0x00
     INNER JOIN ResourceAddress ra WITH(NOLOCK) ON ra.ResourceId = r.ResourceId
     LEFT JOIN ResourceLocation rl WITH(NOLOCK) ON ra.ResourceLocationId = rl.ResourceLocationId
                                                   AND rl.Deleted = 0x0
     LEFT JOIN FunctionDescription f WITH(NOLOCK) ON f.Deleted = 0x00
                                                     AND f.FunctionId = r.PrimaryFunctionId
     LEFT JOIN BillingRole br WITH(NOLOCK) ON os.BillingRoleId = br.BillingRoleId
     INNER JOIN Workgroup w WITH(NOLOCK) ON dr.WorkgroupId = w.WorkgroupId
     INNER JOIN ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.Type = 'OPP'
                                                           AND CAST(o.Status AS VARCHAR(38)) = sc.StatusCode
                                                           AND sc.HistogramIncluded = 0x01
     LEFT JOIN FunctionDescription fi WITH(NOLOCK) ON fi.Deleted = 0x00
                                                      AND fi.FunctionId = os.FunctionId
     LEFT JOIN FiscalPeriod fp WITH(NOLOCK) ON o.FPBillingOfficeId = fp.BillingOfficeId
                                               AND fp.Deleted = 0x0
                                               AND @CurrentDate BETWEEN fp.StartDate AND fp.EndDate
WHERE os.ResourceId <> @NullId
      {1}
      AND @StartDate <= os.EndDate
      AND os.StartDate <= @FinishDate";

        private const string ViewAclStatement = @"DELETE [~ResourceDemandItems]
FROM [~ResourceDemandItems] di WITH (NOLOCK)     
     INNER JOIN [dbo].[AccessCheck_Opportunity] ac ON ac.OpportunityId = di.Entity_Name_Id
                                                      AND ac.ResourceId = @ResourceId
                                                      AND ac.Accessible = 0
WHERE di.EntityType = 'OPP';";

        /// <summary>
        /// Feature checks are baked in as literals when this property is read, so the text reflects
        /// the feature set given to the constructor. The first three WHEN branches deny edit before
        /// any feature grant is tested, so their order matters. In the MDO and MOP branches the OR
        /// conditions are grouped, so edit is granted only together with that feature.
        /// The second UPDATE must follow the first because
        /// DeleteAccess reads the EditAccess just written.
        /// </summary>
        public string EditAclQuery => $@"DECLARE @OppServiceCurrentUserWorkgroupId UNIQUEIDENTIFIER;
SELECT @OppServiceCurrentUserWorkgroupId = WorkgroupId FROM ResourceWorkgroup WITH (NOLOCK) WHERE ResourceId = @ResourceId;

UPDATE [~ResourceDemandItems]
  SET
      EditAccess = CASE
                       --Current user does not have access to the customer 
                       WHEN EXISTS
(
    SELECT TOP 1 1
    FROM AccessCheck_Customer ac
    WHERE ac.CustomerId = o.CustomerId
          AND ac.ResourceId = @ResourceId
          AND ac.Accessible = 0x00
)
                       THEN 0x00
                       --Current user does not have access to the opportunity billing office
                       WHEN o.BillingOfficeId IS NOT NULL
                            AND EXISTS
(
    SELECT TOP 1 1
    FROM AccessCheck_BillingOffice acbo
    WHERE acbo.BillingOfficeId = o.BillingOfficeId
          AND acbo.ResourceId = @ResourceId
          AND acbo.Accessible = 0x00
)
                       THEN 0x00
                       --Current user does not have access to the customer billing office
                       WHEN EXISTS
(
    SELECT TOP 1 1
    FROM AccessCheck_CustomerBillingOffice accbo
    WHERE accbo.CustomerId = o.CustomerId
          AND accbo.ResourceId = @ResourceId
          AND accbo.Accessible = 0x00
)
                       THEN 0x00
                       --Current user has manage all opportunities 
                       WHEN {CheckFeature("MAO")} = 0x01
                       THEN 0x01
                       --Current user has manage department opportunities  resides in the same workgroup as the sales rep or has access to the sales reps workgroup
                       WHEN {CheckFeature("MDO")} = 0x01
                            AND (salesrepwg.WorkgroupId = @OppServiceCurrentUserWorkgroupId
                            OR acw.WorkgroupId IS NOT NULL)
                       THEN 0x01
                       --Current user has create opportunity and they are the sales rep
                       WHEN {CheckFeature("COP")} = 0x01
                            AND o.SalesRepId = @ResourceId
                       THEN 0x01
                       --Current user has manage opportunity and opportunity is available to all or they are the sales rep
                       WHEN {CheckFeature("MOP")} = 0x01
                            AND (o.AvailableToAll = 0x01
                            OR o.SalesRepId = @ResourceId)
                       THEN 0x01                       
                       --Current user has manage opportunity and are listed as an opportunity member
                       WHEN {CheckFeature("MOP")} = 0x01
                            AND EXISTS
(
    SELECT TOP 1 1
    FROM OpportunityMembers om WITH (NOLOCK)
    WHERE om.ResourceId = @ResourceId
          AND om.OpportunityId = o.OpportunityId
)
                       THEN 0x01
                       ELSE 0x00
                   END
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN Opportunity o WITH (NOLOCK) ON o.OpportunityId = di.Entity_Name_Id
     INNER JOIN [dbo].[AccessCheck_Opportunity] aco ON aco.OpportunityId = di.Entity_Name_Id
                                                      AND aco.ResourceId = @ResourceId
                                                      AND aco.Accessible = 0x01
     INNER JOIN ResourceWorkgroup salesrepwg WITH (NOLOCK) ON salesrepwg.ResourceId = o.SalesRepId
     LEFT OUTER JOIN [~AccessibleWorkgroups] acw WITH (NOLOCK) ON acw.WorkgroupId = salesrepwg.WorkgroupId
WHERE di.EntityType = 'OPP';

UPDATE [~ResourceDemandItems]
  SET
      DeleteAccess = CASE
                       --Current user has delete opportunities
                         WHEN {CheckFeature("DOP")} = 0x01
                              OR di.EditAccess = 0x01
                         THEN 0x01
                         ELSE 0x00
                     END
FROM [~ResourceDemandItems] di WITH (NOLOCK)
WHERE di.EntityType = 'OPP';";

        /// <summary>
        /// Passes the text, with {0} in both access columns and {1} in the WHERE clause, to
        /// GetInsert along with the optional columns. Opportunities whose status has no 'OPP'
        /// ScenarioCommittedStatus row with HistogramIncluded set are dropped by that inner join.
        /// </summary>
        public string GetInsertQuery(WebApi.Models.ResourceScheduling.DemandTypeCriteriaModel criteria, WebApi.Models.ResourceScheduling.WorkgroupSettingsModel workgroupSettings)
        {
            return GetInsert(InsertStatement, criteria, workgroupSettings, _optionalColumns);
        }

        /// <summary>
        /// No resource request status filter applies to opportunity rows, so the empty string adds
        /// nothing.
        /// </summary>
        public string ResourceRequestStatusFilterQuery => string.Empty;

        /// <summary>
        /// Returns the fixed text, so the view check does not depend on the feature set, unlike
        /// EditAclQuery.
        /// </summary>
        public string ViewAclQuery => ViewAclStatement;

        #endregion

        #region Private Functionality

        /// <summary>
        /// Returns 0x01 when the code is in the set and 0x00 otherwise. In the second UPDATE, a
        /// user without DOP still gets DeleteAccess 0x01 on any row whose EditAccess was just set
        /// to 0x01.
        /// </summary>
        private string CheckFeature(string featureCode)
        {
            return _features.Contains(featureCode) ? "0x01" : "0x00";
        }

        #endregion
    }
}
