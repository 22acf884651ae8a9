/*
 * Loads the resources a requester may pick for a project, each with its day conversion and flags,
 * by running one raw SQL batch through Dapper. Get chooses the text to run. It is either the full
 * RetrievalQuery with its $$FEATUREFILTER$$ marker filled from featureFilter or blanked, or, when
 * explicit ids are given, AdditionalResourcesQuery with its {0} slot filled by
 * GetProjectAdditionalResourcesQuery. Either batch ends in a single SELECT whose rows Dapper maps
 * onto ProjectResourceDTO, and Get wraps that list in the web entity.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Albezo.BusinessServices.WebEntities.ProjectResources;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Common.Utility;

namespace Albezo.BusinessServices.Repositories.ProjectResources
{
    /// <summary>
    /// Holds no state: each Get opens and disposes its own connection and builds its SQL text by
    /// string replacement, so the only bound parameters are the requester's ResourceId and the
    /// ProjectId.
    /// </summary>
    public class ProjectResourcesRepository : IProjectResourcesRepository
    {
        private const string RetrievalQuery = @"
IF EXISTS
(
    SELECT ResourceId
    FROM Resources r WITH(NOLOCK)
    WHERE r.ResourceId = @ResourceId
          AND r.Deleted = 0x0
)
    BEGIN
        SET NOCOUNT ON;
        DECLARE @ConversionToDay NUMERIC(5, 3)= 8, @Manager TINYINT= 0, @NullId UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000', @Continue BIT= 0x0, @ProjectTeamRestriction BIT= 0x0, @TaskRestriction BIT= 0x0, @ProjectedResourcekRestriction BIT= 0x0;
        DECLARE @Resources TABLE
        (PResourceId       UNIQUEIDENTIFIER, 
         GlobalWorkgroupId UNIQUEIDENTIFIER, 
         WorkgroupId       UNIQUEIDENTIFIER, 
         ConversionToDay   NUMERIC(5, 3), 
         Name              NVARCHAR(200), 
         AlternateName     NVARCHAR(200), 
         FullName          NVARCHAR(403), 
         Unassigned        BIT NOT NULL
                               DEFAULT 0x0
        );
        DECLARE @AssignedResources TABLE(ResourceId UNIQUEIDENTIFIER);
        DECLARE @AvailableResources TABLE(ResourceId UNIQUEIDENTIFIER);
        DECLARE @Tasks TABLE
        (TaskId        UNIQUEIDENTIFIER, 
         WBS           VARCHAR(510), 
         Deleted       BIT DEFAULT 0x0, 
         Draft         BIT DEFAULT 0x0, 
         ManagerTask   BIT DEFAULT 0x0, 
         Visible       BIT DEFAULT 0x0, 
         ViewResources BIT DEFAULT 0x0
        );
        SELECT @ConversionToDay = ConversionToDay
        FROM ServerSettings WITH(NOLOCK)
        WHERE ConversionToDay > 0;
        SELECT @Manager = dbo.[F_IsProjectManager](@ProjectId, @ResourceId);
        IF @Manager > 0
            SET @Continue = 0x1;
            ELSE
            BEGIN
                INSERT INTO @Tasks
                (TaskId, 
                 Deleted, 
                 Draft, 
                 WBS
                )
                       SELECT TaskId, 
                              Deleted, 
                              Draft, 
                              WBS
                       FROM Tasks WITH(NOLOCK)
                       WHERE ProjectId = @ProjectId
                             AND ((Deleted = 0x1
                                   AND Draft = 0x1)
                                  OR (Deleted = 0x0
                                      AND Draft = 0x0));

                --find summary tasks  where task manager is assigned 
                UPDATE @Tasks
                  SET 
                      Visible = 0x1
                FROM @Tasks t
                     CROSS APPLY
                (
                    SELECT TOP 1 TaskId
                    FROM @Tasks t2
                    WHERE t.WBS + N'.' = LEFT(t2.WBS, LEN(t.WBS) + 1)
                ) tt
                WHERE t.Deleted = 0x0
                      AND EXISTS
                (
                    SELECT TOP 1 1
                    FROM TaskAssignment ta WITH(NOLOCK)
                    WHERE t.TaskId = ta.TaskId
                          AND ta.ResourceId = @ResourceId
                          AND ta.Deleted = 0x0
                );
                IF EXISTS
                (
                    SELECT TOP 1 1
                    FROM @Tasks
                    WHERE Visible = 0x1
                ) -- Task manager 
                    SET @Continue = 0x1;
        END;
        IF @Continue = 0x1
            BEGIN
                INSERT INTO @AssignedResources(ResourceId)
                       SELECT DISTINCT 
                              ta.ResourceId
                       FROM Tasks t WITH(NOLOCK)
                            INNER JOIN TaskAssignment ta WITH(NOLOCK) ON t.TaskId = ta.TaskId
                       WHERE t.ProjectId = @ProjectId
                             AND t.Deleted = t.Draft
                             AND ta.Deleted = t.Deleted;
        END;
        SELECT @ProjectTeamRestriction = bo.RestrictTaskAssignments&e.AllowPrjResourceRequest, 
               @TaskRestriction = bo.RestrictTaskAssignments&e.AllowTaskResourceRequest, 
               @ProjectedResourcekRestriction = bo.RestrictTaskAssignments&~e.AllowTaskResourceRequest&~e.AllowPrjResourceRequest&(~e.OverrideTaskRestriction|~bo.AllowOverrideTaskRestriction)
        FROM Project p WITH(NOLOCK)
             INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = p.EngagementId
                                                     AND e.Deleted = 0x0
             INNER JOIN BillingOfficeInvoiceDefaults bo WITH(NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
        WHERE p.ProjectId = @Projectid
              AND p.Deleted = 0x0;
        IF @ProjectTeamRestriction = 0x1
            BEGIN
                INSERT INTO @AvailableResources(ResourceId)
                       SELECT r.ResourceId
                       FROM Resources r WITH(NOLOCK)
                            INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                          AND wm.Historical = 0x0
                            INNER JOIN dbo.FT_AccessCheckWorkgroup(@ResourceId, 0x1) aw ON wm.WorkgroupId = aw.Workgroupid
                       WHERE r.Deleted = 0x0
                             AND r.ExemptFromResRequest = 0x1
                       UNION
                       SELECT pt.ResourceId
                       FROM ProjectTeam pt WITH(NOLOCK)
                            INNER JOIN Resources r WITH(NOLOCK) ON r.Deleted = 0x0
                                                                   AND r.ResourceId = pt.ResourceId
                            INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                          AND wm.Historical = 0x0
                       WHERE pt.Deleted = 0
                             AND pt.ProjectId = @Projectid
                             AND ISNULL(pt.ResourceId, @NullId) <> @NullId;
        END;
            ELSE
            IF @TaskRestriction = 0x1
                BEGIN
                    INSERT INTO @AvailableResources(ResourceId)
                           SELECT r.ResourceId
                           FROM Resources r WITH(NOLOCK)
                                INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                              AND wm.Historical = 0x0
                                INNER JOIN dbo.FT_AccessCheckWorkgroup(@ResourceId, 0x1) aw ON wm.WorkgroupId = aw.Workgroupid
                           WHERE r.Deleted = 0x0
                                 AND r.ExemptFromResRequest = 0x1;
            END;
                ELSE
                IF @ProjectedResourcekRestriction = 0x1
                    BEGIN
                        INSERT INTO @AvailableResources(ResourceId)
                               SELECT r.ResourceId
                               FROM Resources r WITH(NOLOCK)
                                    INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                                  AND wm.Historical = 0x0
                                    INNER JOIN dbo.FT_AccessCheckWorkgroup(@ResourceId, 0x1) aw ON wm.WorkgroupId = aw.Workgroupid
                               WHERE r.Deleted = 0x0
                                     AND r.ExemptFromResRequest = 0x1
                               UNION
                               SELECT pr.ResourceId
                               FROM ProjectedResources pr WITH(NOLOCK)
                                    INNER JOIN Resources r WITH(NOLOCK) ON r.Deleted = 0x0
                                                                           AND r.ResourceId = pr.ResourceId
                                    INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                                  AND wm.Historical = 0x0
                                    INNER JOIN Project p WITH(NOLOCK) ON pr.EngagementId = p.EngagementId
                                                                         AND p.ProjectId = @ProjectId
                               WHERE ISNULL(pr.ResourceId, @NullId) <> @NullId;
                END;
                    ELSE
                    BEGIN
                        INSERT INTO @AvailableResources(ResourceId)
                               SELECT PResourceId
                               FROM PreferredResource pr WITH(NOLOCK)
                                    INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = pr.PResourceId
                                                                                  AND wm.Historical = 0x0
                               WHERE pr.ResourceId = @ResourceId
                               UNION
                               SELECT r.ResourceId
                               FROM Resources r WITH(NOLOCK)
                                    INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId
                                                                                  AND wm.Historical = 0x0
                               WHERE r.ResourceId = @ResourceId
                                     AND r.Deleted = 0x0;
                END;
        INSERT INTO @Resources
        (PResourceId, 
         GlobalWorkgroupId, 
         WorkgroupId, 
         ConversionToDay, 
         Name, 
         AlternateName, 
         FullName, 
         Unassigned
        )
               SELECT av.ResourceId, 
                      wm.GlobalWorkgroupId, 
                      wm.WorkgroupId,
                      CASE
                          WHEN rp.ConversionToDay > 0
                          THEN rp.ConversionToDay
                          ELSE w.ConversionToDay
                      END, 
                      r.Name, 
                      r.AlternateName, 
                      r.FullName, 
                      0x0 AS Unassigned
               FROM @AvailableResources av
                    INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = av.ResourceId
                                                                  AND wm.Historical = 0x0
                    INNER JOIN Workgroup w WITH(NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
                                                           AND w.Deleted = 0x0
                    INNER JOIN ResourcePayroll rp WITH(NOLOCK) ON rp.ResourceId = av.ResourceId
                    INNER JOIN Resources r WITH(NOLOCK) ON av.ResourceId = r.ResourceId
                                                           AND r.deleted = 0x0

               -- feature filter will be added here if required           
               $$FEATUREFILTER$$    
               UNION
               SELECT ar.ResourceId, 
                      wm.GlobalWorkgroupId, 
                      wm.WorkgroupId,
                      CASE
                          WHEN rp.ConversionToDay > 0
                          THEN rp.ConversionToDay
                          ELSE w.ConversionToDay
                      END, 
                      r.Name, 
                      r.AlternateName, 
                      r.FullName, 
                      r.Deleted AS Unassigned
               FROM @AssignedResources ar
                    INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.ResourceId = ar.ResourceId
                                                                  AND wm.Historical = 0x0
                    INNER JOIN Workgroup w WITH(NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
                    INNER JOIN ResourcePayroll rp WITH(NOLOCK) ON rp.ResourceId = ar.ResourceId
                    INNER JOIN Resources r WITH(NOLOCK) ON ar.ResourceId = r.ResourceId
               UNION
               SELECT ar.ResourceId, 
                      @NullId, 
                      @NullId, 
                      ISNULL(rp.ConversionToDay, 0) AS ConversionToDay, 
                      r.Name, 
                      r.AlternateName, 
                      r.FullName, 
                      0x1 AS Unassigned
               FROM @AssignedResources ar
                    INNER JOIN Resources r WITH(NOLOCK) ON ar.ResourceId = r.ResourceId
                    LEFT OUTER JOIN ResourcePayroll rp WITH(NOLOCK) ON rp.ResourceId = ar.ResourceId
               WHERE NOT EXISTS
               (
                   SELECT TOP 1 1
                   FROM WorkgroupMember wm WITH(NOLOCK)
                   WHERE ar.ResourceId = wm.ResourceId
                         AND wm.Historical = 0x0
               );
        UPDATE @Resources
          SET 
              ConversionToDay = wgp.ConversionToDay
        FROM @Resources re
             INNER JOIN Workgroup w WITH(NOLOCK) ON re.WorkgroupId = w.WorkgroupId
                                                    AND re.ConversionToDay = 0
             CROSS APPLY
        (
            SELECT TOP 1 ConversionToDay
            FROM Workgroup wgp WITH(NOLOCK)
            WHERE wgp.ConversionToDay <> 0
                  AND wgp.Deleted = 0x0
                  AND (wgp.IncludeChildren = 0x1
                       AND wgp.OBS = LEFT(w.OBS, LEN(wgp.OBS)))
            ORDER BY LEN(wgp.OBS) DESC
        ) wgp;
        UPDATE @Resources
          SET 
              ConversionToDay = @ConversionToDay
        WHERE ConversionToDay = 0;

        --Preferred Resources
        SELECT r.PResourceId Id, 
               r.Name Name, 
               r.AlternateName AlternateName, 
               r.FullName FullName, 
               r.ConversionToDay, 
               r.Unassigned,
               rr.ExemptFromResRequest ExemptFromResourceRequest
        FROM @Resources r
        INNER JOIN Resources rr WITH (NOLOCK) ON r.PResourceId = rr.ResourceId
        ORDER BY r.FullName;
        SET NOCOUNT OFF;
END;
";
        /// <summary>
        /// Spliced in place of $$FEATUREFILTER$$, this becomes the WHERE clause of the first SELECT
        /// only. So just the restriction-based pool is narrowed to resources having at least one
        /// listed feature code, either directly in ResourceFeature or through the vResRoleFeat
        /// view, while assigned resources pass unfiltered. NOEXPAND makes SQL Server read the view
        /// through its own index.
        /// </summary>
        private const string featureFilter = @"
			-- feature code filter
			WHERE av.ResourceId in (
				select f.resourceid
				from (
					SELECT f.ResourceId,f.featurecode
					FROM    ResourceFeature f WITH (NOLOCK) 
					WHERE f.ResourceId = av.ResourceId
					UNION
					SELECT	f.ResourceId,f.featurecode
					FROM	vResRoleFeat f (noexpand)
					WHERE f.ResourceId = av.ResourceId
				) as f 
				WHERE f.featurecode in ($$FEATURES$$)
			)
        ";

        /// <summary>
        /// Returns only the resources written into {0}, with no requester or project checks. A
        /// listed id yields one row per current workgroup membership, and only when it has a
        /// ResourcePayroll row; deleted resources come back with Unassigned set. The conversion
        /// fallback matches RetrievalQuery, but no ExemptFromResourceRequest column is selected, so
        /// that DTO property keeps its default false. Because string.Format fills {0}, any literal
        /// brace added to this text must be doubled.
        /// </summary>
        private const string AdditionalResourcesQuery = @"
DECLARE @ConversionToDay NUMERIC(5, 3) = 8;
DECLARE @NewResources TABLE
(ResourceId       UNIQUEIDENTIFIER
);
DECLARE @Resources TABLE
(PResourceId       UNIQUEIDENTIFIER,
    GlobalWorkgroupId UNIQUEIDENTIFIER,
    WorkgroupId       UNIQUEIDENTIFIER,
    ConversionToDay   NUMERIC(5, 3),
    Name              NVARCHAR(200),
    AlternateName     NVARCHAR(200),
    FullName          NVARCHAR(403),
    Unassigned        BIT NOT NULL DEFAULT 0x0
);

SELECT @ConversionToDay = ConversionToDay
FROM ServerSettings WITH (NOLOCK)
WHERE ConversionToDay > 0;
        
{0};
        
INSERT INTO @Resources
(PResourceId,
    GlobalWorkgroupId,
    WorkgroupId,
    ConversionToDay,
    Name,
    AlternateName,
    FullName,
    Unassigned
)
SELECT ar.ResourceId,
        wm.GlobalWorkgroupId,
        wm.WorkgroupId,
        CASE
            WHEN rp.ConversionToDay > 0
            THEN rp.ConversionToDay
            ELSE w.ConversionToDay
        END,
        r.Name,
        r.AlternateName,
        r.FullName,
        r.Deleted AS Unassigned
FROM @NewResources ar
    INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = ar.ResourceId
                                                    AND wm.Historical = 0x0
    INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId
    INNER JOIN ResourcePayroll rp WITH (NOLOCK) ON rp.ResourceId = ar.ResourceId
    INNER JOIN Resources r WITH (NOLOCK) ON ar.ResourceId = r.ResourceId;
UPDATE @Resources
    SET
        ConversionToDay = wgp.ConversionToDay
FROM @Resources re
        INNER JOIN Workgroup w WITH (NOLOCK) ON re.WorkgroupId = w.WorkgroupId
                                                AND re.ConversionToDay = 0
        CROSS APPLY
(
    SELECT TOP 1 ConversionToDay
    FROM Workgroup wgp WITH (NOLOCK)
    WHERE wgp.ConversionToDay <> 0
            AND wgp.Deleted = 0x0
            AND (wgp.IncludeChildren = 0x1
                AND wgp.OBS = LEFT(w.OBS, LEN(wgp.OBS))) ORDER BY LEN(wgp.OBS) DESC
) wgp;
UPDATE @Resources
    SET
        ConversionToDay = @ConversionToDay
WHERE ConversionToDay = 0;

SELECT r.PResourceId Id,
        r.Name Name,
        r.AlternateName AlternateName,
        r.FullName FullName,
        r.ConversionToDay,
        r.Unassigned
FROM @Resources r ORDER BY r.FullName;";

        /// <summary>
        /// Picks one query text in priority order. An AdditionalResourceIds list, even an empty
        /// one, replaces everything else. Otherwise a non-empty Features list fills the feature
        /// filter. Otherwise the filter marker is blanked.
        /// </summary>
        public WebEntities.ProjectResources.ProjectResources Get(ProjectResourcesFilter filter)
        {
            filter.ArgumentIsNotNull(nameof(filter));

            List<ProjectResourceDTO> responses;
            // The connection is disposed when this block ends, after the rows have already been
            // copied into a list.
            using (IDbConnection conn = ConnectionFactory.GetConnection())
            {
                // Dapper binds these properties by name to @ResourceId and @ProjectId; the
                // additional-resources text references neither, and they are sent regardless.
                var parms = new {
                    filter.ResourceId,
                    filter.ProjectId
                };

                // By default the pool comes from the engagement and billing-office bits, checked
                // in order. With RestrictTaskAssignments and the engagement's project-request
                // flag, it takes exempt resources in workgroups the requester can access plus the
                // project team. Else, with the task-request flag, it takes the exempt ones alone.
                // Else, with neither flag and unless the engagement overrides and the office
                // allows overriding, it takes exempt ones plus the engagement's projected
                // resources. Otherwise, including when no project row matches, it takes the
                // requester's preferred resources and the requester.
                string query = RetrievalQuery;

                // The check is for null, not emptiness: an empty id list still takes this path and
                // inserts nothing into @NewResources, so the batch selects no rows.
                if (filter.AdditionalResourceIds != null)
                {
                    // When AdditionalResourceIds are specified it overrides all other filtering behavior.
                    query = GetProjectAdditionalResourcesQuery(filter.AdditionalResourceIds);
                }
                else if (filter.Features != null && filter.Features.Any()) 
                {
                    // Each feature is wrapped in single quotes with inner quotes doubled, so x'y
                    // becomes 'x''y' and a null entry becomes ''; the list A, B yields 'A','B'.
                    List<string> features = new List<string>();
                    // An empty Features list does not reach here, since it would leave IN () in
                    // the SQL, which SQL Server rejects as a syntax error.
                    filter.Features.ForEach(s => { features.Add($"'{s?.Replace("'", "''")}'"); });
                    // The features go into featureFilter first, and then the whole filter replaces
                    // the marker, landing just before the first UNION of the final insert.
                    query = query.Replace("$$FEATUREFILTER$$", featureFilter.Replace("$$FEATURES$$", string.Join(",", features)));
                }
                else 
                {
                    // The marker must still be removed when no features are given, since a literal
                    // $$FEATUREFILTER$$ left in the batch is not valid T-SQL.
                    query = query.Replace("$$FEATUREFILTER$$", String.Empty);
                }

                // Only the first grid is read; the table-variable inserts and updates return no
                // result sets, so the first grid is the batch's final SELECT.
                using (SqlMapper.GridReader multiResults = conn.QueryMultiple(query, parms))
                {
                    // Each row's ConversionToDay is the payroll value if positive, else the
                    // workgroup's. A remaining 0 takes the deepest live ancestor workgroup by OBS
                    // prefix that has IncludeChildren and a nonzero value, then the server
                    // default. For example, workgroup 1.2.3 with both values 0 takes 7.5 from a
                    // qualifying 1.2 ahead of 6 from a qualifying 1. Rows with the null workgroup
                    // id match no workgroup and go straight to the default. Unassigned is 1 for
                    // deleted assigned resources and for assigned ones with no current workgroup,
                    // and a resource in two workgroups yields two rows.
                    responses = multiResults.Read<ProjectResourceDTO>().ToList();
                }
            }

            // The list goes to the web entity as is, keeping the FullName order set in SQL.
            return new WebEntities.ProjectResources.ProjectResources { Resources = responses };
        }

        /// <summary>
        /// Builds the additional-resources batch by writing the ids as VALUES rows into the {0}
        /// slot. Each id is enumerated once and kept in input order, duplicates included, so a
        /// repeated id produces repeated result rows.
        /// </summary>
        private static string GetProjectAdditionalResourcesQuery(IEnumerable<Guid> resourceIds)
        {
            resourceIds.ArgumentIsNotNull(nameof(resourceIds));

            List<string> newResourceIds = new List<string>();
            foreach (var r in resourceIds)
            {
                // A Guid formats as hex digits and hyphens, so quoting it and wrapping it in
                // parentheses gives one VALUES row that SQL Server converts to UNIQUEIDENTIFIER on
                // insert.
                newResourceIds.Add($"('{r}')");
            }

            // With no ids the slot stays empty, because an INSERT followed by no VALUES rows would
            // be a syntax error.
            if (!newResourceIds.Any())
            {
                return string.Format(AdditionalResourcesQuery, string.Empty);
            }
            else
            {
                // For ids g1 and g2 the slot becomes INSERT INTO @NewResources(ResourceId) VALUES
                // ('g1'), ('g2'), followed by the semicolon already in the template.
                return string.Format(AdditionalResourcesQuery, "INSERT INTO @NewResources(ResourceId) VALUES " + string.Join(", ", newResourceIds) + " ");
            }
        }
    }
}
