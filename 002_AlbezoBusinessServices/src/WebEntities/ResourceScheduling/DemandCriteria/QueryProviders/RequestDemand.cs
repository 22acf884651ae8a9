/*
 * Supplies the SQL text for request-based demand: an insert batch that selects RequestDemand rows
 * and then works out Entity_Billable for 'REQ' rows in [~ResourceDemandItems], a view ACL
 * statement that deletes 'REQ' rows whose request is marked inaccessible, and an edit ACL
 * statement that grants edit and delete. The SELECT keeps rows whose resource is in
 * [~DemandResources] and is not @NullId, whose customer and engagement are not deleted, whose
 * resource has a ResourceAddress row, and whose request type, status and soft-booked flag match a
 * 'REQ' committed status included in the histogram. @CustomerCriteria narrows customers only when
 * @CustomerCriteriaExists is not 0x0, and @PNDUnit picks Effort for 'H', EffortDays for 'D' and
 * EffortFTE otherwise. The constructor keeps the feature set, which gates the edit ACL through
 * CheckFeature.
 */
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    /// <summary>
    /// query Provider for request Demand
    /// </summary>
    public sealed class RequestDemand : DemandQueryBase, IDemandQuery
    {
        /// <summary>
        /// insert DB statement for getting data for request demand
        /// </summary>
        private const string InsertStatement =
            @"SELECT rd.ResourceId,
       r.Name,
       dr.WorkgroupId,
       w.Name,
       r.PrimaryFunctionId,
       ISNULL(f.Name, ''),
       ISNULL(rl.ResourceLocationId, @NullId),
       ISNULL(rl.Description, ''),
       rq.RequestId,
       rq.RequestNum,
       sc.[Type],
       @Request, 
       rd.RequestDemandId,
       rq.Description,
       rd.StartDate,
       rd.EndDate,
       CASE @PNDUnit
            WHEN 'H'
            THEN  rd.Effort
            WHEN 'D'
            THEN rd.EffortDays
            ELSE rd.EffortFTE
       END,
       0 EstimatedHours,
       @NullId,
       '',
       '',
       @NullId,
       '',
       '',
       0x00 Entity_Billable,
       0x00 Task_Billable,
       sc.[Committed], 
       rd.FunctionId,
       ISNULL(fi.Name, ''),
       rd.SoftBooked,
       rd.ConversionToDay, 
       Null TaskId,
       {0} EditAccess,
       {0} DeleteAccess,
       rd.WorkingDays
FROM [~DemandResources] dr WITH (NOLOCK)
     INNER JOIN RequestDemand rd WITH (NOLOCK) ON dr.ResourceId = rd.ResourceId
     INNER JOIN Request rq WITH (NOLOCK) ON rq.RequestId = rd.RequestId
     INNER JOIN Customer c WITH(NOLOCK) ON rq.CustomerId = c.CustomerId
                                           AND c.Deleted = 0x0
                                           AND (@CustomerCriteriaExists = 0x0
                                                OR EXISTS
     (
        SELECT TOP 1 1
        FROM @CustomerCriteria ccr
        WHERE c.CustomerId = ccr.Id
     ))
     INNER JOIN Engagement e WITH (NOLOCK) ON rq.EngagementId = e.EngagementId
                                              AND e.Deleted = 0x00
     INNER JOIN [Resources] r WITH (NOLOCK) ON r.ResourceId = dr.ResourceId
                                               AND r.Deleted = 0x00
     INNER JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
     LEFT JOIN ResourceLocation rl WITH (NOLOCK) ON ra.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
     LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.Deleted = 0x00
                                                      AND f.FunctionId = r.PrimaryFunctionId
     INNER JOIN Workgroup w WITH (NOLOCK) ON dr.WorkgroupId = w.WorkgroupId
     INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.Type = 'REQ'
                                                            AND sc.SubType = rq.RequestType
                                                            AND sc.StatusCode = rq.RequestStatus
                                                            AND sc.SoftBooked = rd.SoftBooked
                                                            AND sc.HistogramIncluded = 0x01
     LEFT JOIN FunctionDescription fi WITH (NOLOCK) ON fi.Deleted = 0x00
                                               AND fi.FunctionId = rd.FunctionId
WHERE rd.ResourceId <> @NullId
      {1}
      AND @StartDate <= rd.EndDate
      AND rd.StartDate <= @FinishDate;

DECLARE @RequestBillable TABLE
(Engagementid         UNIQUEIDENTIFIER,
 RequestId            UNIQUEIDENTIFIER,
 RequestType          VARCHAR(3),
 RequestBillingType   TINYINT,
 Product              UNIQUEIDENTIFIER,
 ProductFixedUnitCost BIT,
 Billable             BIT
);
INSERT INTO @RequestBillable
(Engagementid,
 RequestId,
 RequestType,
 RequestBillingType,
 Product,
 ProductFixedUnitCost
)
       SELECT r.Engagementid,
              r.RequestId,
              r.RequestType,
              erb.RequestBillingType,
              r.Product,
              p.ProductFixedUnitCost
       FROM [~ResourceDemandItems] rd WITH (NOLOCK)
            INNER JOIN Request r WITH (NOLOCK) ON rd.Entity_Name_Id = r.RequestId
                                                  AND rd.EntityType = 'REQ'
            INNER JOIN EngRequestBillingRule erb WITH (NOLOCK) ON r.EngagementId = erb.EngagementId
                                                                  AND erb.Deleted = 0x0
                                                                  AND (r.RequestType = erb.RequestType
                                                                       OR (erb.RequestType IS NULL
                                                                           AND NOT EXISTS
                                                                          (
                                                                              SELECT TOP 1 1
                                                                              FROM EngRequestBillingRule erb1 WITH (NOLOCK)
                                                                              WHERE erb1.EngagementId = r.EngagementId
                                                                                    AND erb1.Deleted = 0x0
                                                                                    AND erb1.RequestType = r.RequestType
                                                                          )))
            INNER JOIN Product p WITH (NOLOCK) ON r.Product = p.ProductId;
UPDATE @RequestBillable
  SET
      Billable = CASE
                     WHEN RequestBillingType = 1
                     THEN 0x0
                     ELSE 0x1
                 END
FROM @RequestBillable
WHERE RequestBillingType IN(0, 1, 4);

-- SLA Based
UPDATE @RequestBillable
  SET
      Billable = CASE
                     WHEN NOT EXISTS
(
    SELECT TOP 1 1
    FROM EngagementSLA es WITH (NOLOCK)
    WHERE es.EngagementId = rb.EngagementId
          AND (es.RequestType = rb.RequestType
               OR es.RequestType IS NULL)
          AND es.ProductId = rb.Product
          AND es.Deleted = 0x0
)
                     THEN 0x1
                     ELSE 0x0
                 END
FROM @RequestBillable rb
WHERE rb.RequestBillingType = 2;

-- Effort and Product 
UPDATE @RequestBillable
  SET
      Billable = CASE
                     WHEN rb.ProductFixedUnitCost = 0x0
                     THEN 0x1
                     ELSE 0x0
                 END
FROM @RequestBillable rb
WHERE rb.RequestBillingType = 3
      AND NOT EXISTS
(
    SELECT TOP 1 1
    FROM EngagementProduct ep WITH (NOLOCK)
    WHERE ep.EngagementId = rb.EngagementId
          AND ep.ProductId = rb.Product
          AND ep.Deleted = 0x0
);
UPDATE @RequestBillable
  SET
      Billable = CASE
                     WHEN EXISTS
(
    SELECT TOP 1 1
    FROM EngagementProduct ep WITH (NOLOCK)
    WHERE ep.EngagementId = rb.EngagementId
          AND ep.ProductId = rb.Product
          AND ep.Deleted = 0x0
          AND ep.EngagementFixed = 0x0
)
                     THEN 0x1
                     ELSE 0x0
                 END
FROM @RequestBillable rb
WHERE rb.RequestBillingType = 3
      AND rb.Billable IS NULL;
UPDATE [~ResourceDemandItems]
  SET
      Entity_Billable = rb.Billable
FROM [~ResourceDemandItems] rd WITH (NOLOCK)
     INNER JOIN @RequestBillable rb ON rd.Entity_Name_Id = rb.RequestId;";

        /// <summary>
        /// edit Acl DB query
        /// </summary>
        public string EditAclQuery
        {
            // Rebuilt on each read, with CheckFeature results spliced into the final condition.
            // The closing UPDATE sets EditAccess and DeleteAccess to 0x01 on 'REQ' rows whose
            // request type is editable, not deleted and has EnableResDemandInfo, and whose
            // AccessCheck_Request row for @ResourceId has Accessible = 0x01, provided feature MRQ
            // or CRQ is in the set. With neither, the condition reads 0x00 = 0x01 OR 0x00 = 0x01
            // and no row is updated. Rows that do not match keep the flags they already hold.
            get
            {
                // The first part fills @EditableRequestTypes. A type qualifies when udfaccess has
                // neither a view (restrictiontype 0x0) nor an edit (0x1) row for it, or when it
                // has one and @ResourceId matches a grant: a role it holds ('UDR'), itself
                // ('RES'), the global workgroup of a current, non-deleted workgroup it belongs to
                // ('GWG'), or such a workgroup directly or, with includechildren, as a child of
                // the granted one ('WGR'). Example: a type with only an edit row plus a 'RES' row
                // for @ResourceId qualifies. Several matching grants can list a type more than
                // once; the UPDATE only sets constants, so repeats change nothing.
                return @"DECLARE @EditableRequestTypes TABLE(RequestType VARCHAR(3));

INSERT INTO @EditableRequestTypes
SELECT rt.code
FROM requesttype rt WITH (NOLOCK)
     OUTER APPLY
(
    SELECT TOP 1 CAST(1 AS INT) AS access
    FROM udfaccess uv WITH (NOLOCK)
    WHERE uv.field = rt.code
          AND uv.restrictiontype = 0x0
) AS viewaccess
     OUTER APPLY
(
    SELECT TOP 1 CAST(1 AS INT) AS access
    FROM udfaccess ue WITH (NOLOCK)
    WHERE ue.field = rt.code
          AND ue.restrictiontype = 0x1
) AS editaccess
     OUTER APPLY
(
    SELECT TOP 1 CAST(1 AS INT) AS access
    FROM udfaccess u WITH (NOLOCK)
    WHERE u.accesstype = 'UDR'
          AND EXISTS
(
    SELECT TOP 1 1
    FROM resourcerole rr WITH (NOLOCK)
    WHERE rr.roleid = u.accessid
          AND rr.resourceid = @ResourceId
)
          AND u.field = rt.code
    UNION ALL
    SELECT TOP 1 CAST(1 AS INT) AS access
    FROM udfaccess u WITH (NOLOCK)
    WHERE u.accesstype = 'RES'
          AND u.accessid = @ResourceId
          AND u.field = rt.code
    UNION ALL
    SELECT TOP 1 CAST(1 AS INT) AS access
    FROM udfaccess u WITH (NOLOCK)
         INNER JOIN workgroupmember wgm WITH (NOLOCK) ON wgm.resourceid = @ResourceId
                                                         AND wgm.historical = 0x0
         INNER JOIN workgroup w WITH (NOLOCK) ON w.workgroupid = wgm.workgroupid
                                                 AND w.deleted = 0x0
    WHERE u.accesstype = 'GWG'
          AND u.accessid = w.globalworkgroupid
          AND u.field = rt.code
    UNION ALL
    SELECT TOP 1 CAST(1 AS INT) AS access
    FROM udfaccess u WITH (NOLOCK)
         INNER JOIN workgroupmember wgm WITH (NOLOCK) ON wgm.resourceid = @ResourceId
                                                         AND wgm.historical = 0x0
         INNER JOIN workgroup w WITH (NOLOCK) ON w.workgroupid = wgm.workgroupid
                                                 AND w.deleted = 0x0
    WHERE u.accesstype = 'WGR'
          AND u.field = rt.code
          AND (w.workgroupid = u.accessid
               OR u.includechildren = 0x1
               AND EXISTS
(
    SELECT TOP 1 1
    FROM workgrouprelation wgr WITH (NOLOCK)
    WHERE wgr.parentworkgroupid = u.accessid
          AND wgr.childworkgroupid = wgm.workgroupid
))
) AS uu
WHERE((viewaccess.access IS NULL
       AND editaccess.access IS NULL)
      OR ((viewaccess.access IS NOT NULL
           OR editaccess.access IS NOT NULL)
          AND uu.access = 1));

UPDATE [~ResourceDemandItems]
  SET
      EditAccess = 0x01,
      DeleteAccess = 0x01
FROM [~ResourceDemandItems] di WITH (NOLOCK)
     INNER JOIN Request r WITH (NOLOCK) ON r.RequestId = di.Entity_Name_Id
     INNER JOIN @EditableRequestTypes ert ON ert.RequestType = r.RequestType   
     INNER JOIN RequestType rt WITH (NOLOCK) ON rt.Code = r.RequestType
                                                AND rt.Deleted = 0x00
                                                AND rt.EnableResDemandInfo = 0x01
     INNER JOIN [dbo].[AccessCheck_Request] ac ON ac.RequestId = di.Entity_Name_Id
                                                  AND ac.ResourceId = @ResourceId
                                                  AND ac.Accessible = 0x01
WHERE di.EntityType = 'REQ'      
      AND (" + this.CheckFeature("MRQ") + @" = 0x01
           OR " + this.CheckFeature("CRQ") + " = 0x01);";
            }
        }

        /// <summary>
        /// Feature codes taken from the constructor arguments; read only by CheckFeature.
        /// </summary>
        private readonly ISet<string> _features;

        /// <summary>
        /// secondary column like duration
        /// </summary>
        private readonly IEnumerable<string> _optionalColumns = new List<string>()
        {
            "Duration"
        };

        /// <summary>
        /// args is checked before Features is read from it, and Features must be non-null; Criteria
        /// is neither checked nor kept by this class.
        /// </summary>
        public RequestDemand(DemandQueriesArgs args)
        {
            args.ArgumentIsNotNull(nameof(args));
            args.Features.ArgumentIsNotNull(nameof(args.Features));

            this._features = args.Features;
        }

        /// <summary>
        /// Get insert query for getting dimension details request resource demand
        /// </summary>
        /// <param name="criteria">demand type criteria</param>
        /// <param name="workgroupSettings">work group specific settings</param>
        /// <returns>query string</returns>
        public string GetInsertQuery(DemandTypeCriteriaModel criteria, WorkgroupSettingsModel workgroupSettings)
        {
            // InsertStatement goes to GetInsert unchanged, with only Duration as an optional
            // column. After the SELECT, the batch reads 'REQ' rows already in
            // [~ResourceDemandItems] and picks each request's billing rule: the one for its
            // RequestType, or the rule with no RequestType only when none matches. Billing type 0
            // or 4 gives billable, 1 not billable, and 2 billable unless an EngagementSLA covers
            // the product. For type 3, a product not on the engagement is billable without
            // ProductFixedUnitCost; one on it only with EngagementFixed = 0x1 stays NULL after the
            // first type-3 update, then gets 0x0. Results are copied to Entity_Billable by
            // RequestId.
            return this.GetInsert(RequestDemand.InsertStatement, criteria, workgroupSettings, this._optionalColumns, "");
        }

        // Not needed for Request demands
        public string ResourceRequestStatusFilterQuery => string.Empty;

        /// <summary>
        /// View Acl db query
        /// </summary>
        private const string ViewAclStatement = @"DELETE [~ResourceDemandItems]
FROM [~ResourceDemandItems] di WITH (NOLOCK)     
     INNER JOIN [dbo].[AccessCheck_Request] ac ON ac.RequestId = di.Entity_Name_Id
                                                    AND ac.ResourceId = @ResourceId
                                                    AND ac.Accessible = 0x00
WHERE di.EntityType = 'REQ';";


        public string ViewAclQuery => ViewAclStatement;

        /// <summary>
        /// Returns the literal SQL text "0x01" or "0x00" for splicing into the edit ACL statement,
        /// not a bool.
        /// </summary>
        private string CheckFeature(string featureCode)
        {
            // Parsed as (Contains(...) ?? false) ? "0x01" : "0x00", so a null set yields "0x00";
            // codes are matched with the set's own comparer.
            return this._features?.Contains(featureCode) ?? false ? "0x01" : "0x00";
        }
    }
}
