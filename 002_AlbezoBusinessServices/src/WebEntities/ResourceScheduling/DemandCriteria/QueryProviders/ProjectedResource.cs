/*
 * Supplies the SQL text for projected-resource demand on engagements, then trims and flags it per
 * user. The insert text selects one row per qualifying ProjectedResources record. It keeps only
 * undeleted customers (filtered by @CustomerCriteria when @CustomerCriteriaExists is set),
 * engagements whose status is not C or F, rows with no task created, requests whose status is
 * outside the excluded list, and items overlapping the @StartDate to @FinishDate window. The view
 * ACL text then deletes ENG rows in [~ResourceDemandItems] that @ResourceId cannot access, and the
 * edit ACL text sets EditAccess and DeleteAccess on the remaining rows, with feature flags inlined
 * as bit literals. Because the insert CROSS APPLYs [~RSWSettings], an empty settings table yields
 * no rows at all.
 */
using System;
using System.Collections.Generic;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    /// <summary>
    /// Provides query definitions for retrieval, creation (insert), and security acl
    /// specifically for engagments with projected resource demand types.
    /// </summary>
    public sealed class ProjectedResource : DemandQueryBase, IDemandQuery
    {
        private const string InsertStatement =
            @"SELECT ISNULL(CASE
                  WHEN rs.ShowAssignedResource = 0x00
                       AND ISNULL(dr.ResourceType, 'N') = 'N'
                  THEN r2.ResourceId
                  ELSE pr.ResourceId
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
       e.EngagementId,
       e.Name,
       sc.[Type],
       @Engagement, 
       pr.ProjectedResourceId,
       ISNULL(br.[Description], ''),
       pr.StartDate,
       pr.FinishDate,
       CASE @PNDUnit
           WHEN 'H'
           THEN ISNULL(pr.EstimatedHours,0)
           WHEN 'D'
           THEN ISNULL(pr.EstimatedDays,0)
           ELSE ISNULL(pr.EstimatedFTE,0)
       END,
       0 EstimatedHours,
       ISNULL(pr.RequestId, @NullId),
       ISNULL(prr.RequestNumber, ''),
       ISNULL(rrs.Description, ''),
       ISNULL(CASE
                  WHEN pr.RequestId IS NULL
                  THEN pr.RequestedResourceId
                  ELSE prr.RequestedResourceId
              END, @NullId),
       ISNULL(r2.Name, ''),
       CASE
           WHEN ISNULL(prh.Details, '') <> ''
           THEN prh.Details
           ELSE ISNULL(pr.Comments, '')
       END,
       e.Billable Entity_Billable,
       0x00 Task_Billable,
       sc.[Committed],
       pr.FunctionId,
       ISNULL(fi.Name, ''),
       pr.SoftBooked,
       pr.ConversionToDay,
       NULL TaskId,
       {0} EditAccess,
       {0} DeleteAccess, 
       CASE
            WHEN rs.ShowAssignedResource = 0x00
                AND ISNULL(dr.ResourceType, 'N') = 'N'
            THEN 0x01
            ELSE 0x00
       END,
       pr.WorkingDays,
       boid.AllowSoftBooking
FROM ProjectedResources pr WITH (NOLOCK)
     INNER JOIN Customer c WITH(NOLOCK) ON pr.CustomerId = c.CustomerId
                                           AND c.Deleted = 0x0
                                           AND (@CustomerCriteriaExists = 0x0
                                                OR EXISTS
     (
        SELECT TOP 1 1
        FROM @CustomerCriteria ccr
        WHERE c.CustomerId = ccr.Id
     ))
     INNER JOIN Engagement e WITH (NOLOCK) ON pr.EngagementId = e.EngagementId
                                              AND e.EngagementStatus NOT IN('C', 'F')
     AND e.Deleted = 0x00
     INNER JOIN BillingOfficeInvoiceDefaults boid WITH (NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
                                                                   AND (boId.RestrictTaskAssignments = 0x00
                                                                        OR (boId.RestrictTaskAssignments = 0x01
                                                                            AND e.AllowTaskResourceRequest = 0x00
                                                                            AND e.AllowPrjResourceRequest = 0x00))
     INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON e.EngagementStatus = sc.StatusCode
                                                            AND sc.SoftBooked = pr.SoftBooked
                                                            AND sc.Type = 'ENG'
                                                            AND sc.HistogramIncluded = 0x01
     LEFT JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON pr.RequestId = prr.RequestId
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
     LEFT JOIN [~DemandResources] dr ON pr.ResourceId = dr.ResourceId
     LEFT JOIN [Resources] r WITH (NOLOCK) ON pr.ResourceId = r.ResourceId
                                              AND r.Deleted = 0x00
     LEFT JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
     LEFT JOIN ResourceLocation  rl WITH (NOLOCK) ON  ra.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
     LEFT JOIN [Resources] r2 WITH (NOLOCK) ON ISNULL(CASE
                                                          WHEN pr.RequestId IS NULL
                                                          THEN pr.RequestedResourceId
                                                          ELSE prr.RequestedResourceId
                                                      END, @NullId) = r2.ResourceId
                                               AND r2.Deleted = 0x00
     LEFT JOIN ResourceAddress ra2 WITH (NOLOCK) ON r2.ResourceId = ra2.ResourceId
     LEFT JOIN ResourceLocation  rl2 WITH (NOLOCK) ON ra2.ResourceLocationId= rl2.ResourceLocationId AND rl2.Deleted =0x0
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
     LEFT JOIN BillingRole br WITH (NOLOCK) ON pr.BillingRoleId = br.BillingRoleId
                                               AND br.Deleted = 0x00
     LEFT JOIN FunctionDescription fi WITH (NOLOCK) ON fi.Deleted = 0x00
                                               AND fi.FunctionId = pr.FunctionId
WHERE pr.TaskCreated = 0x00
      AND ISNULL(prr.CurrentStatus, '') NOT IN('CAN', 'CAI', 'CAR', 'REJ', 'DEL')
AND (EXISTS
    (
        SELECT TOP 1 1
        FROM [~DemandResources] r WITH (NOLOCK)
        WHERE pr.ResourceId <> @NullId
              AND r.ResourceId = pr.ResourceId
    )
     OR EXISTS
    (
        SELECT TOP 1 1
        FROM [~DemandResources] r WITH (NOLOCK)
        WHERE r.ResourceId = ISNULL(CASE
                                        WHEN pr.RequestId IS NULL
                                        THEN pr.RequestedResourceId
                                        ELSE prr.RequestedResourceId
                                    END, @NullId)
    )
     OR EXISTS
    (
        SELECT TOP 1 1
        FROM @AccessibleWorkgroups a
        WHERE ISNULL(pr.ResourceId, @NullId) = @NullId
              AND ISNULL(prr.RequestedResourceId, @NullID) = @NullId
              AND prr.ManagerWorkgroupId IS NOT NULL
              AND prr.ManagerWorkgroupId = a.WorkgroupId
    ))
{1}
AND @StartDate <= pr.FinishDate
AND pr.StartDate <= @FinishDate";

        private const string ViewAclStatement =
            @"DELETE [~ResourceDemandItems]
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN [dbo].[AccessCheck_Engagement] ac ON ac.EngagementId = di.Entity_Name_Id
                                                     AND ac.ResourceId = @ResourceId
                                                     AND ac.Accessible = 0x00
WHERE di.EntityType = 'ENG';";

        /// <summary>
        /// Read only by ResourceRequestStatusFilterQuery, which passes its
        /// ResourceRequestStatusCriteria along with DemandType.PRJ.
        /// </summary>
        private readonly DemandCriteriaModel _criteria;
        private readonly ISet<string> _features;
        /// <summary>
        /// Handed to the base GetInsert on every GetInsertQuery call, together with the insert text
        /// and the caller's criteria and workgroup settings. The list is created once per instance
        /// and is not changed in this class.
        /// </summary>
        private readonly IEnumerable<string> _optionalColumns = new List<string>
        {
            "Entity_IsRequestedResource",
            "Duration",
            "AllowSoftBooking",
        };

        /// <summary>
        /// Constructs an instance of the class, with reference to argument dto parameter.
        /// </summary>
        /// <param name="args">The arguments passed.</param>
        /// <seealso cref="DemandQueriesArgs"/>
        public ProjectedResource(DemandQueriesArgs args)
        {
            // args is checked first because the next two checks dereference it to reach Criteria
            // and Features.
            args.ArgumentIsNotNull("args");
            // Criteria and Features are both used later, by ResourceRequestStatusFilterQuery and
            // CheckFeature, so each is checked before being stored.
            args.Criteria.ArgumentIsNotNull("Criteria");
            args.Features.ArgumentIsNotNull("Features");

            _criteria = args.Criteria;
            // Example: with features {APR, CE}, a billing manager on an engagement whose
            // associated workgroup is accessible fails the first WHEN because ME is missing, but
            // meets the second, so EditAccess and then DeleteAccess become 0x01. Rows that fail
            // the customer, engagement or billing office joins are not updated and keep the value
            // the insert gave them.
            _features = args.Features;
        }

        /// <summary>
        /// Gets the acl query.
        /// </summary>
        /// <value>
        /// The acl query.
        /// </value>
        public string EditAclQuery { get => @"UPDATE [~ResourceDemandItems]
  SET
      EditAccess = CASE
                       WHEN " + CheckFeature("APR") + @" = 0x01
                            AND " + CheckFeature("ME") + @" = 0x01
                            AND ab.Accessible = 0x01
                            AND aw.WorkgroupId IS NOT NULL
                       THEN 0x01
                       WHEN " + CheckFeature("APR") + @" = 0x01
                            AND aw.WorkgroupId IS NOT NULL
                            AND e.BillingManagerId = @ResourceId
                            AND (" + CheckFeature("ME") + @" = 0x01
                                 OR " + CheckFeature("CE") + @" = 0x01
                                 OR " + CheckFeature("VE") + @" = 0x01)
                       THEN 0x01
                       ELSE 0x00
                   END
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = di.Entity_Name_Id
     INNER JOIN [dbo].[AccessCheck_Customer] ac ON e.CustomerId = ac.CustomerId
                                                   AND ac.ResourceId = @ResourceId
                                                   AND ac.Accessible = 0x01
     INNER JOIN [dbo].[AccessCheck_Engagement] ae ON e.EngagementId = ae.EngagementId
                                                     AND ae.ResourceId = @ResourceId
                                                     AND ae.Accessible = 0x01
     INNER JOIN [dbo].[AccessCheck_BillingOffice] ab ON e.BillingOfficeId = ab.BillingOfficeId
                                                        AND ab.ResourceId = @ResourceId
     LEFT OUTER JOIN @AccessibleWorkgroups aw ON aw.WorkgroupId = e.AssociatedWorkgroup
WHERE di.EntityType = 'ENG';

UPDATE [~ResourceDemandItems]
  SET
      DeleteAccess = EditAccess
FROM [~ResourceDemandItems] di WITH (NOLOCK)
WHERE di.EntityType = 'ENG';"; }

        /// <summary>
        /// Returns the insertion query to insert scheduled projected demand items.
        /// </summary>
        /// <param name="criteria">The <see cref="DemandTypeCriteriaModel"/> instance criteria to include.</param>
        /// <param name="workgroupSettings">The <see cref="WorkgroupSettingsModel"/> instance of the associated resource workgroups.</param>
        /// <seealso cref="WorkgroupSettingsModel"/>
        /// <seealso cref="ResourceDemandItemModel"/>
        /// <returns>The sql insertion statement.</returns>
        public string GetInsertQuery(DemandTypeCriteriaModel criteria, WorkgroupSettingsModel workgroupSettings)
            => GetInsert(
                InsertStatement,
                criteria,
                workgroupSettings,
                _optionalColumns);

        /// <summary>
        /// Gets the resource request status filter query.
        /// </summary>
        /// <value>
        /// The resource request status filter query.
        /// </value>
        public string ResourceRequestStatusFilterQuery => GetResourceRequestStatusFilterQuery(DemandType.PRJ, _criteria.ResourceRequestStatusCriteria);

        /// <summary>
        /// Gets the view acl query.
        /// </summary>
        /// <value>
        /// The view acl query.
        /// </value>
        public string ViewAclQuery => ViewAclStatement;

        /// <summary>
        /// Turns a feature code into the SQL bit literal "0x01" when the set contains it and "0x00"
        /// otherwise; EditAclQuery concatenates the result straight into its CASE conditions.
        /// Without ME, for example, "0x00 = 0x01" is always false, so only the billing manager
        /// branch can grant access. The getter calls this on every read, so the text reflects the
        /// set at that moment.
        /// </summary>
        private string CheckFeature(string featureCode)
            => _features.Contains(featureCode) ? "0x01" : "0x00";
    }
}
