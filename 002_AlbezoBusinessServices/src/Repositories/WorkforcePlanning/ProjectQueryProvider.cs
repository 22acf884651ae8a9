/*
 * Supplies the SQL for project-based daily demand. PreQuery gathers qualifying task assignments
 * for the resources in @Resources into #TaskAssignment and links each to its latest DemandItems
 * id. GetDemandQuery then reads the matching DailyDistribution rows between @OffsetDate and
 * @EndDate. Because it reads #TaskAssignment, it must run after PreQuery in the same session.
 */
using System.Diagnostics.CodeAnalysis;
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
	/// <inheritdoc />
	[ExcludeFromCodeCoverage]
	public class ProjectQueryProvider :
		IDailyAllocationByDemandQueryProvider
	{
		private const string DemandPreQuery = @"IF OBJECT_ID('tempdb..#TaskAssignment') IS NOT NULL
    DROP TABLE #TaskAssignment;

CREATE TABLE #TaskAssignment
(ResourceId UNIQUEIDENTIFIER,
 EntityId   UNIQUEIDENTIFIER,
 CustomerId UNIQUEIDENTIFIER,
 Id         INT
 PRIMARY KEY(EntityId)
);

INSERT INTO #TaskAssignment
(ResourceId,
 EntityId,
 CustomerId
)
       SELECT ta.ResourceId,
              ta.TaskAssignmentId,
              ta.CustomerId
       FROM [dbo].TaskAssignment ta WITH(NOLOCK)
            INNER JOIN @Resources r ON ta.ResourceId = r.Id
            INNER JOIN [dbo].Customer c WITH(NOLOCK) ON c.CustomerId = ta.CustomerId
            INNER JOIN [dbo].Project p WITH(NOLOCK) ON p.ProjectId = ta.ProjectId
                                                 AND p.Deleted = 0x0
                                                 AND @OffsetDate <= ta.PlannedFinish
                                                 AND ta.Deleted = 0x0
                                                 AND ISNULL(ta.TaskStatus, '') <> 'C'
            INNER JOIN [dbo].ScenarioCommittedStatus sc WITH(NOLOCK) ON sc.TYPE = 'PRJ'
                                                                  AND sc.SUBTYPE = ''
                                                                  AND p.ProjectStatus = sc.StatusCode
                                                                  AND sc.SoftBooked = ta.SoftBooked
                                                                  AND sc.COMMITTED = 0x1;

UPDATE #TaskAssignment
  SET 
      ID = tt.Id
FROM #TaskAssignment ta
     CROSS APPLY
(
    SELECT MAX(di.Id) ID, 
           di.EntityId
    FROM [dbo].DemandItems di WITH(NOLOCK)
    WHERE di.EntityId = ta.EntityId
    GROUP BY di.EntityId
) tt;
";

		/// <inheritdoc />
		public DemandType DemandType => DemandType.Project;

		/// <inheritdoc />
		public string PreQuery => DemandPreQuery;

		/// <inheritdoc />
		public string GetDemandQuery(bool includeSysNonWorkingDays = false)
		{
			// Hours are reported per customer, typed 'CUS', with CustomerId as EntityId and null
			// effort reported as 0. When includeSysNonWorkingDays is false, dates listed for the
			// resource in SystemNonWorkingDaysDynamic are excluded. When it is true, that join and
			// its filter are omitted, so those dates stay in the result.
			return $@"
SELECT tt.ResourceId,
       tt.DemandDate,
       CAST(ISNULL(tt.Effort, 0) AS NUMERIC(12, 5)) [Hours],
       'CUS' AS [Type],
       tt.CustomerId AS EntityId
FROM
(
    SELECT ta.ResourceId,
           da.DemandDate,
           da.DemandHours Effort,
           ta.CustomerId
    FROM #TaskAssignment ta WITH(NOLOCK)
         INNER JOIN [dbo].DailyDistribution da WITH(NOLOCK) ON ta.ID = da.ID
                                                         AND da.DemandDate BETWEEN @OffsetDate AND @EndDate
{(includeSysNonWorkingDays
		   ? string.Empty
		   : @"
        LEFT OUTER JOIN [WorkforcePlanning].SystemNonWorkingDaysDynamic rnw WITH(NOLOCK)
            ON rnw.NonWorkingDate = da.DemandDate
            AND rnw.ResourceId = ta.ResourceId
        WHERE  rnw.ResourceId IS NULL ")}

) tt
";
		}
	}
}
