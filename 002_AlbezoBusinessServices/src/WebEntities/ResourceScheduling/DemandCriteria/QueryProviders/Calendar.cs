/*
 * Builds the SQL text that loads calendar availability entries into the demand working table and
 * then trims and flags those rows according to the current user's rights. The insert text keeps
 * its {0} and {1} placeholders and goes to the base GetInsert. The edit and view texts are built
 * from the feature set captured in the constructor, with each feature test turned into a 0x01 or
 * 0x00 literal by CheckFeature. The view text deletes rows from [~ResourceDemandItems], and the
 * edit text sets EditAccess and DeleteAccess on rows with EntityType 'CAL', all keyed on
 * @ResourceId.
 */
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders
{
    /// <summary>
    /// Resource calendar demand service query provider
    /// </summary>
    public sealed class Calendar : DemandQueryBase, IDemandQuery
    {
        /// <summary>
        /// Holds the current user's feature codes; every query property that calls CheckFeature
        /// tests membership against this set each time it is read.
        /// </summary>
        private readonly ISet<string> _features;

        #region Constructor

        /// <summary>
        /// Both the argument and its Features set go through ArgumentIsNotNull before the set is
        /// kept, so CheckFeature works on the set passed in here.
        /// </summary>
        public Calendar(DemandQueriesArgs args)
        {
            args.ArgumentIsNotNull(nameof(args));
            args.Features.ArgumentIsNotNull(nameof(args.Features));

            _features = args.Features;
        }

        #endregion

        #region Queries

        private const string InsertStatement = @"SELECT ra.ResourceId,
       r.Name,
       dr.WorkgroupId,
       w.Name,
       r.PrimaryFunctionId,
       ISNULL(f.Name, ''),
       ISNULL(rl.ResourceLocationId, @NullId),
       ISNULL(rl.Description, ''),
       ra.ResourceId,
       @Calendar, 
       sc.[Type],
       @Calendar, 
       ra.AvailabilityId,
       LEFT(ra.Description, 480)+CASE
                       WHEN ra.FullDay = 0x1
                       THEN ''
                       ELSE ' ('+LTRIM(CASE
                                     WHEN ISNULL(re.TimeFormat, 12) = 12
                                     THEN LOWER(RIGHT(CONVERT( VARCHAR, ra.StartTime, 100), 7))+' - '+LOWER(RIGHT(CONVERT(VARCHAR, ra.EndTime, 100), 7))
                                     ELSE CASE
                                              WHEN CHARINDEX('0', LEFT(CONVERT(VARCHAR, ra.StartTime, 108), 5)) = 1
                                              THEN RIGHT(LEFT(CONVERT(VARCHAR, ra.StartTime, 108), 5), 4)
                                              ELSE LEFT(CONVERT(VARCHAR, ra.StartTime, 108), 5)
                                          END+' - '+CASE
                                                        WHEN CHARINDEX('0', LEFT(CONVERT(VARCHAR, ra.EndTime, 108), 5)) = 1
                                                        THEN RIGHT(LEFT(CONVERT(VARCHAR, ra.EndTime, 108), 5), 4)
                                                        ELSE LEFT(CONVERT(VARCHAR, ra.EndTime, 108), 5)
                                                    END
                                 END)+')'
                   END,
       ra.ResourceAvailabilityDate,
       EndDate,
       0 PlannedHours,
       0 EstimatedHours,
       @NullId,
       '',
       '',
       @NullId,
       '',
       ISNULL(ra.Comments, ''),
       0x00 Entity_Billable,
       0x00 Task_Billable,
       sc.[Committed], 
       NULL,
       '',
       0x00,
       ra.ConversionToDay, 
       Null  TaskId,
       {0} EditAccess,
       {0} DeleteAccess
FROM [~DemandResources] dr WITH (NOLOCK)
     INNER JOIN [Resources] r WITH (NOLOCK) ON r.ResourceId = dr.ResourceId
                                               AND r.Deleted = 0x00
     INNER JOIN ResourceAddress rad WITH (NOLOCK) ON rad.ResourceId = r.ResourceId
     LEFT JOIN ResourceLocation rl WITH (NOLOCK) ON rad.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
     LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.Deleted = 0x00
                                                      AND f.FunctionId = r.PrimaryFunctionId
     INNER JOIN Workgroup w WITH (NOLOCK) ON dr.WorkgroupId = w.WorkgroupId
     INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON dr.ResourceId = ra.ResourceId
                                                         AND ra.TaskId IS NULL
     INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON sc.Type = 'CAL'
                                                            AND CAST(ra.Flexible AS VARCHAR(1)) = sc.StatusCode
                                                            AND sc.HistogramIncluded = 0x01
    LEFT JOIN ResourceExtension re WITH (NOLOCK) ON re.ResourceId=@ResourceId
WHERE ra.NonWorkingDay = 0
	 {1}
      AND @StartDate <= ra.EndDate
      AND ra.ResourceAvailabilityDate <= @FinishDate";

        /// <summary>
        /// The CTE collects the workgroups the current resource reaches directly or through a role.
        /// EditAccess is granted on another resource's entry only in such a workgroup with MOC, or
        /// on the user's own entry with MPC. DeleteAccess checks DPC on own entries first; on
        /// others' entries in a reachable workgroup it needs DOC, plus NWD when the joined entry
        /// has NonWorkingDay above zero. Example: DOC without NWD allows deleting another
        /// resource's working-day entry but not a non-working one.
        /// </summary>
        public string EditAclQuery => $@"WITH CTE(WorkgroupId)
     AS (
     SELECT wa.WorkgroupId
     FROM WorkgroupAccessResources wa WITH (NOLOCK)          
          INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wa.WorkgroupId
                                                  AND w.Deleted = 0x00
     WHERE wa.WorkgroupAccessResourceId = @ResourceId
     UNION
     SELECT wa.WorkgroupId
     FROM WorkgroupAccessRoles wa WITH (NOLOCK)
          INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wa.WorkgroupId
                                                  AND w.Deleted = 0x00
          INNER JOIN ResourceRole rr WITH (NOLOCK) ON rr.RoleId = wa.WorkgroupAccessRoleID
     WHERE rr.ResourceId = @ResourceId)     
    UPDATE [~ResourceDemandItems]
	 SET
		EditAccess = CASE
					  WHEN (c.WorkgroupId IS NOT NULL 
                                AND {CheckFeature("MOC")} = 0x01
						  AND di.Resource_Name_Id <> @ResourceId)
						 OR ({CheckFeature("MPC")} = 0x01
							AND di.Resource_Name_Id = @ResourceId)
					  THEN 0x01
					  ELSE 0x00
				   END,
		DeleteAccess = CASE
					    WHEN {CheckFeature("DPC")} = 0x01
						    AND di.Resource_Name_Id = @ResourceId
					    THEN 0X01
					    WHEN c.WorkgroupId IS NOT NULL 
                                  AND {CheckFeature("DOC")} = 0x01
						    AND {CheckFeature("NWD")} = 0x01
						    AND di.Resource_Name_Id <> @ResourceId
						    AND ra.NonWorkingDay > 0
					    THEN 0X01
					    WHEN c.WorkgroupId IS NOT NULL 
                                  AND {CheckFeature("DOC")} = 0x01
						    AND di.Resource_Name_Id <> @ResourceId
						    AND ra.NonWorkingDay = 0
					    THEN 0X01
					    ELSE 0x00
					END
    FROM [~ResourceDemandItems] di WITH (NOLOCK)         
	    INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON ra.ResourceId = di.Resource_Name_Id
												 AND ra.AvailabilityId = di.Item_Name_Id
         LEFT OUTER JOIN CTE c WITH (NOLOCK) ON c.WorkgroupId = di.Resource_Workgroup_Id
    WHERE di.EntityType = 'CAL';";

        /// <summary>
        /// Hands the text, with {0} in both access columns and {1} inside the WHERE clause, to the
        /// base GetInsert together with the criteria and workgroup settings. Entries whose Flexible
        /// value has no 'CAL' ScenarioCommittedStatus row with HistogramIncluded set are dropped by
        /// that inner join.
        /// </summary>
        public string GetInsertQuery(WebApi.Models.ResourceScheduling.DemandTypeCriteriaModel criteria, WebApi.Models.ResourceScheduling.WorkgroupSettingsModel workgroupSettings)
        {
            return GetInsert(InsertStatement, criteria, workgroupSettings);
        }

        /// <summary>
        /// No resource request status filter applies to calendar rows, so the empty string adds
        /// nothing.
        /// </summary>
        public string ResourceRequestStatusFilterQuery => string.Empty;

        /// <summary>
        /// Deletes calendar rows outside accessible workgroups. Both rights groups sit inside one
        /// parenthesised OR, so each stays bound by the entity type and workgroup filters.
        /// </summary>
        public string ViewAclQuery => $@"DELETE [~ResourceDemandItems]
FROM [~ResourceDemandItems] di WITH (NOLOCK)     
     LEFT OUTER JOIN [~AccessibleWorkgroups] ac WITH (NOLOCK) ON ac.WorkgroupId = di.Resource_Workgroup_Id                                                             
WHERE di.EntityType = 'CAL'
      AND ac.WorkgroupId IS NULL 
      AND (({CheckFeature("MPC")} = 0x00
      AND {CheckFeature("VPC")} = 0x00
      AND {CheckFeature("DPC")} = 0x00
      AND di.Resource_Name_Id = @ResourceId)
     OR ({CheckFeature("MOC")} = 0x00
         AND {CheckFeature("VOC")} = 0x00
         AND {CheckFeature("DOC")} = 0x00
         AND di.Resource_Name_Id <> @ResourceId));";

        #endregion

        #region Private Functionality

        /// <summary>
        /// Turns a feature code into a SQL binary literal, so a test such as 0x01 = 0x01 is fixed
        /// in the text before it reaches the server; a code not in the set yields 0x00.
        /// </summary>
        private string CheckFeature(string featureCode)
        {
            return _features.Contains(featureCode) ? "0x01" : "0x00";
        }

        #endregion
    }
}
