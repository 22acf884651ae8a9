using System.Collections.Generic;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    /// <summary>
    /// query Provider for project Resource Demand
    /// </summary>
    public sealed class ProjectTeam : DemandQueryBase, IDemandQuery
    {

        /// <summary>
        /// edit Acl DB statement
        /// </summary>
        private const string EditAclStatement =
            @"UPDATE [~ResourceDemandItems]
  SET
      EditAccess = CASE
                       WHEN EXISTS (SELECT TOP 1 1 FROM ManageMember m2 WITH (NOLOCK) WHERE m2.ProjectId = di.Entity_Name_Id AND m2.ResourceId = @ResourceId)
                            AND boid.RestrictTaskAssignments = 0x01
                       THEN 0x01
                       ELSE 0x00
                   END,
      DeleteAccess = CASE
                         WHEN EXISTS (SELECT TOP 1 1 FROM ManageMember m2 WITH (NOLOCK) WHERE m2.ProjectId = di.Entity_Name_Id AND m2.ResourceId = @ResourceId)
                              AND boid.RestrictTaskAssignments = 0x01
                         THEN 0x01
                         ELSE 0x00
                     END
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN ManageMember mm WITH (NOLOCK) ON mm.ProjectId = di.Entity_Name_Id
     INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = mm.EngagementId
     INNER JOIN BillingOfficeInvoiceDefaults boid WITH (NOLOCK) ON boid.BillingOfficeId = e.BillingOfficeId
WHERE di.EntityType = 'PRT';";

        /// <summary>
        /// insert db statement for getting project team information
        /// </summary>
        private const string InsertStatement =
            @"SELECT ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN r2.ResourceId
                  ELSE pt.ResourceId
              END, @NullId),
       ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN r2.Name
                  ELSE r.Name
              END, ''),
       ISNULL(w.WorkgroupId, @NullId),
       ISNULL(w.Name, ''),
       f.FunctionId,
       ISNULL(f.Name, ''),
       ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN rl2.ResourceLocationId
                  ELSE rl.ResourceLocationId
              END, @NullId),
       ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN rl2.Description
                  ELSE rl.Description
              END, ''),     
       p.projectId,
       p.Name,
       sc.[Type],
       @ProjectTeam, 
       pt.ProjectTeamId,
       ISNULL(br.[Description], ''),
       pt.StartDate,
       pt.FinishDate,
       CASE @PNDUnit
           WHEN 'H'
           THEN pt.DemandHours
           WHEN 'D'
           THEN pt.DemandDays
           ELSE pt.DemandFTE
       END,
         CASE @PNDUnit
           WHEN 'H'
           THEN pt.EstimatedHours
           WHEN 'D'
           THEN pt.EstimatedDays
           ELSE pt.EstimatedFTE
       END,
       ISNULL(pt.RequestId, @NullId),
       ISNULL(prr.RequestNumber, ''),
       ISNULL(rrs.Description, ''),
       ISNULL(CASE
                  WHEN pt.RequestId IS NULL
                  THEN pt.RequestedResourceId
                  ELSE prr.RequestedResourceId
              END, @NullId),
       ISNULL(r2.Name, ''),
       CASE
           WHEN ISNULL(prh.Details, '') <> ''
           THEN prh.Details
           ELSE ISNULL(pt.Comments, '')
       END,
       e.Billable Entity_Billable,
       0x00 Task_Billable,
       sc.[Committed],
       pt.FunctionId,
       ISNULL(fi.Name, ''),
       pt.SoftBooked,
       pt.ConversionToDay,
       NULL TaskId,
       {0} EditAccess,
       {0} DeleteAccess,
       CASE
            WHEN rs.ShowAssignedResource = 0x00
                AND ISNULL(dr.ResourceType, 'N') = 'N'
            THEN 0x01
            ELSE 0x00
       END,
       pt.WorkingDays,
       boid.AllowSoftBooking
FROM ProjectTeam pt WITH (NOLOCK)
     INNER JOIN Project p WITH (NOLOCK) ON pt.Deleted = 0x00
                                           AND p.Deleted = 0x00
                                           AND pt.ProjectId = p.ProjectId
     AND (@ProjectCriteriaExists = 0x0  OR EXISTS( SELECT TOP 1 1 FROM  @ProjectCriteria pcr WHERE p.ProjectId = pcr.Id))
     INNER JOIN Engagement e WITH (NOLOCK) ON p.EngagementId = e.EngagementId
                                              AND e.AllowPrjResourceRequest = 0x01
     INNER JOIN BillingOfficeInvoiceDefaults boid WITH (NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
                                                                   AND boid.RestrictTaskAssignments = 0x01
     INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON p.ProjectStatus = sc.StatusCode
                                                            AND sc.Type = 'PRT'
                                                            AND sc.SoftBooked = pt.SoftBooked
                                                            AND sc.HistogramIncluded = 0x01
     LEFT JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON pt.RequestId = prr.RequestId
     LEFT OUTER JOIN ResourceRequestStatus rrs WITH (NOLOCK) ON prr.CurrentStatus = rrs.Code
     CROSS APPLY
(
    SELECT ShowAssignedResource
    FROM [~RSWSettings] rs
) rs
     OUTER APPLY
(
    SELECT TOP 1 prh.DeTails
    FROM ProjectedResourcesHistory prh WITH (NOLOCK)
    WHERE prh.RequestId = prr.RequestId ORDER BY prh.CreatedOn DESC
) prh
     LEFT JOIN [~DemandResources] dr ON pt.ResourceId = dr.ResourceId
     LEFT JOIN [Resources] r WITH (NOLOCK) ON pt.ResourceId = r.ResourceId
                                              AND r.Deleted = 0x00
     LEFT JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
     LEFT JOIN ResourceLocation rl WITH (NOLOCK) ON ra.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
     LEFT JOIN [Resources] r2 WITH (NOLOCK) ON ISNULL(CASE
                                                          WHEN pt.RequestId IS NULL
                                                          THEN pt.RequestedResourceId
                                                          ELSE prr.RequestedResourceId
                                                      END, @NullId) = r2.ResourceId
                                               AND r2.Deleted = 0x00
     LEFT JOIN ResourceAddress ra2 WITH (NOLOCK) ON ra2.ResourceId = r2.ResourceId
     LEFT JOIN ResourceLocation rl2 WITH (NOLOCK) ON ra2.ResourceLocationId= rl2.ResourceLocationId AND rl2.Deleted =0x0
     LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.FunctionId = CASE
                                                                         WHEN rs.ShowAssignedResource = 0x00
                                                                              AND ISNULL(dr.ResourceType, 'N') = 'N'
                                                                         THEN r2.PrimaryFunctionId
                                                                         ELSE r.PrimaryFunctionId
                                                                     END
                                                      AND f.Deleted = 0x00
     LEFT JOIN WorkGroupMember wm WITH (NOLOCK) ON wm.ResourceId = CASE
                                                                       WHEN rs.ShowAssignedResource = 0x00
                                                                            AND ISNULL(dr.ResourceType, 'N') = 'N'
                                                                       THEN r2.ResourceId
                                                                       ELSE r.ResourceId
                                                                   END
                                                   AND wm.Historical = 0x00
     LEFT JOIN Workgroup w WITH (NOLOCK) ON wm.WorkgroupId = w.WorkgroupId
     LEFT JOIN BillingRole br WITH (NOLOCK) ON pt.BillingRoleId = br.BillingRoleId
                                               AND br.Deleted = 0x00
     LEFT JOIN FunctionDescription fi WITH (NOLOCK) ON fi.Deleted = 0x00
                                               AND fi.FunctionId = pt.FunctionId
WHERE p.ProjectStatus <> 'C'
      AND ISNULL(prr.CurrentStatus, '') NOT IN('CAN', 'CAI', 'CAR', 'REJ', 'DEL')
     AND (EXISTS
         (
             SELECT TOP 1 1
             FROM [~DemandResources] r WITH (NOLOCK)
             WHERE pt.ResourceId <> @NullId
                   AND r.ResourceId = pt.ResourceId
         )
          OR EXISTS
         (
             SELECT TOP 1 1
             FROM [~DemandResources] r WITH (NOLOCK)
             WHERE r.ResourceId = ISNULL(CASE
                                             WHEN pt.RequestId IS NULL
                                             THEN pt.RequestedResourceId
                                             ELSE prr.RequestedResourceId
                                         END, @NullId)
         )
          OR EXISTS
         (
             SELECT TOP 1 1
             FROM @AccessibleWorkgroups a
             WHERE ISNULL(pt.ResourceId, @NullId) = @NullId
                   AND ISNULL(prr.RequestedResourceId, @NullID) = @NullId
                   AND prr.ManagerWorkgroupId IS NOT NULL
                   AND prr.ManagerWorkgroupId = a.WorkgroupId
         ))
     {1}
     AND @StartDate <= pt.FinishDate
     AND pt.StartDate <= @FinishDate";

        /// <summary>
        /// Criteria taken from the constructor arguments; read only to get
        /// ResourceRequestStatusCriteria when the status filter query is built.
        /// </summary>
        private readonly DemandCriteriaModel _criteria;

        /// <summary>
        /// secondary column like duration
        /// </summary>
        private readonly IEnumerable<string> _optionalColumns = new List<string>()
        {
          "Entity_IsRequestedResource",
          "Duration",
          "AllowSoftBooking"
        };

        /// <summary>
        /// Edit Acl query
        /// </summary>
        public string EditAclQuery => EditAclStatement;

        /// <summary>
        /// Get insert query to get Project team data
        /// </summary>
        /// <param name="criteria">demand type criteria</param>
        /// <param name="workgroupSettings">work group specific settings</param>
        /// <returns>query string</returns>
        public string GetInsertQuery(DemandTypeCriteriaModel criteria, WorkgroupSettingsModel workgroupSettings)
        {
            // InsertStatement reaches the base GetInsert unchanged, its {0} and {1} markers still
            // unfilled, together with the three optional column names and an empty string. In the
            // statement, @PNDUnit 'H' takes DemandHours and EstimatedHours, 'D' the day columns,
            // and any other value the FTE columns. A team survives only if its dates overlap the
            // window: with @StartDate day 5 and @FinishDate day 20, a team from day 1 to day 10
            // passes (5 <= 10 and 1 <= 20), while one from day 21 to day 30 fails. Non-empty
            // details from the latest ProjectedResourcesHistory row replace pt.Comments.
            return this.GetInsert(ProjectTeam.InsertStatement, criteria, workgroupSettings, this._optionalColumns, "");
        }

        /// <summary>
        /// args is checked before args.Criteria is read, since reading Criteria needs a non-null
        /// args; Features on args is neither checked nor used by this class.
        /// </summary>
        public ProjectTeam(DemandQueriesArgs args)
        {
            args.ArgumentIsNotNull(nameof(args));
            args.Criteria.ArgumentIsNotNull(nameof(args.Criteria));

            this._criteria = args.Criteria;
        }

        /// <summary>
        /// Rebuilt on each read from the ProjectTeam demand type and the stored
        /// ResourceRequestStatusCriteria. The insert statement separately drops rows whose request
        /// is in one of its own listed status codes, whatever this filter holds.
        /// </summary>
        public string ResourceRequestStatusFilterQuery => this.GetResourceRequestStatusFilterQuery(Albezo.BusinessServices.ResourceScheduling.DemandType.ProjectTeam, this._criteria.ResourceRequestStatusCriteria);

        /// <summary>
        /// View Acl db query
        /// </summary>
        private const string ViewAclStatement = @"DELETE [~ResourceDemandItems]
FROM [~ResourceDemandItems] di WITH (NOLOCK)     
     INNER JOIN [dbo].[AccessCheck_Project] ac ON ac.ProjectId = di.Entity_Name_Id
                                                    AND ac.ResourceId = @ResourceId
                                                   AND ac.Accessible = 0x00
WHERE di.EntityType = 'PRT';";

        public string ViewAclQuery => ViewAclStatement;
    }
}
