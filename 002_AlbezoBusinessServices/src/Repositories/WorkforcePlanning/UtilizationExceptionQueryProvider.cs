/*
 * Builds T-SQL scripts as strings for utilization exceptions: the resource days whose summed
 * demand hours reach a capacity threshold, fall on a non-working day, or belong to a resource with
 * zero daily capacity. Both public populate overloads pass into one private builder and differ
 * only in how much they delete first. The builder maps the requested demand flags onto registered
 * per-type providers, then joins a fixed header, batched resource inserts, provider pre-queries, a
 * delete step, the insert statements and a footer into one script. Every step reads the @Resources
 * table variable, so their order matters. A separate read query returns stored exceptions and, if
 * asked, their details.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Albezo.BusinessServices.ResourceScheduling;
using MoreLinq;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning 
{
    public class UtilizationExceptionQueryProvider : IUtilizationExceptionQueryProvider 
    {
        private const string RootQuery = @"SET NOCOUNT ON;
DECLARE @OffsetDate DATE, @EndDate DATE;
SELECT @OffsetDate = GETDATE();

DECLARE @Resources TABLE
(Id            UNIQUEIDENTIFIER,
 DailyCapacity NUMERIC(12, 5)
);

SELECT @EndDate = DATEADD(yy, DemandFutureYears, @OffsetDate)
FROM [dbo].ServerSettings WITH(NOLOCK);";

        /// <summary>
        /// Keyed by each provider's own DemandType, so there is at most one provider per demand
        /// type.
        /// </summary>
        private readonly Dictionary<DemandType, IDailyAllocationByDemandQueryProvider> _demandQueryProviders;
        
        public UtilizationExceptionQueryProvider(IEnumerable<IDailyAllocationByDemandQueryProvider> providers) 
        {
            if (providers == null)
            {
                throw new ArgumentNullException("providers");
            }

            // ToDictionary throws ArgumentException if two providers report the same DemandType,
            // so a duplicate registration fails at construction, not at query time.
            _demandQueryProviders = providers.ToDictionary(x => x.DemandType, x => x);
        }

        private string GetPopulateUtilizationExceptionsQuery(Guid resourceManagerId, 
                                                              DemandType demandType,
                                                              decimal capacityThreshold,
                                                              bool includeSysNonWorkingDays,
                                                              Func<Guid, string> delegateCleanupSql,
                                                              params CriteriaMember[] resources)
        {
            // The private builder repeats the public checks so that each entry point enforces the
            // same preconditions before any SQL is built.
            if (resources == null)
            {
                throw new ArgumentException("resources");
            }

            if (demandType == DemandType.None)
            {
                throw new ArgumentException("demandType");
            }
           
            // Splits the flags value into its set members, skipping the zero member because
            // HasFlag(0) is always true. For example, Calendar | TaskAssignment yields Calendar
            // and TaskAssignment, each looked up separately below.
            var demandTypes = Enum.GetValues(typeof(DemandType))
                                  .Cast<Enum>()
                                  .Where(x => Convert.ToInt64(x) != 0 && demandType.HasFlag(x))
                                  .Cast<DemandType>();

            var queryProviders = new List<IDailyAllocationByDemandQueryProvider>();
            foreach (var type in demandTypes)
            {
                IDailyAllocationByDemandQueryProvider queryProvider;
                // Requested types with no registered provider are skipped silently; only an empty
                // result is treated as an error below.
                if (_demandQueryProviders.TryGetValue(type, out queryProvider))
                {
                    queryProviders.Add(queryProvider);
                }
            }

            // Thrown when none of the requested flags has a provider, which also keeps the details
            // CTE below from being empty.
            if (!queryProviders.Any())
            {
                throw new ArgumentException("demandType");
            }

            var sqlBatches = new List<string> { RootQuery };
            // One INSERT per group of at most 1000 rows, the SQL Server limit for a VALUES list.
            // For example, 2500 resources give three statements of 1000, 1000 and 500 rows. An
            // empty array gives no inserts, so @Resources stays empty. Capacity is written with
            // the invariant culture so the decimal separator is always a dot.
            sqlBatches.AddRange(resources.Batch(1000).Select(x => 
                    "INSERT INTO @Resources Values " +
                        string.Join(",", x.Select(y => string.Format("('{0}', {1})", 
                                                                      y.ResourceId,
                                                                      y.DailyCapacity.ToString(CultureInfo.InvariantCulture))))
                            + ";"));
            
            // Each provider's pre-query runs after @Resources is filled and before any delete or
            // insert, in the same order as the providers list.
            sqlBatches.AddRange(queryProviders.Select(x => x.PreQuery));
            // The delete must come after the @Resources inserts, because the targeted cleanup
            // joins on that table. A null delegate falls back to deleting everything for the
            // manager, but both public callers pass a delegate.
            sqlBatches.Add(delegateCleanupSql == null ? 
                               GetUtilizationExceptionsCleanupAllSql(resourceManagerId) :
                               delegateCleanupSql(resourceManagerId));
            // Writes exception rows, then their detail rows, then marks the resources as
            // initialized. The details depend on the exception rows written just before them in
            // the same script.
            sqlBatches.Add(GetPopulateUtilizationExceptionsByResource(resourceManagerId, queryProviders, capacityThreshold, includeSysNonWorkingDays));
            sqlBatches.Add(@"SET NOCOUNT OFF;");

            // Statements are joined with newlines, not GO separators, so the whole script runs as
            // one batch and the @Resources table stays in scope throughout.
            return string.Join(Environment.NewLine, sqlBatches) ?? "";
        }
        
        private static string GetUtilizationExceptionsCleanupAllSql(Guid resourceManagerId)
        {
            return string.Format(@"
DELETE [WorkforcePlanning].[UtilizationExceptionDetails] 
WHERE ResourceManagerId = '{0}';
DELETE [WorkforcePlanning].[UtilizationExceptions] 
WHERE ResourceManagerId = '{1}';
DELETE [WorkforcePlanning].[InitializedResources] 
WHERE ResourceManagerId = '{2}';
", resourceManagerId, resourceManagerId, resourceManagerId);
        }

        private static string GetUtilizationExceptionsCleanupSql(Guid resourceManagerId)
        {
            return string.Format(@"
DELETE ued
FROM [WorkforcePlanning].[UtilizationExceptionDetails] ued 
INNER JOIN @Resources r ON r.Id = ued.ResourceId
WHERE ued.ResourceManagerId = '{0}';
DELETE ue
FROM [WorkforcePlanning].[UtilizationExceptions] ue 
INNER JOIN @Resources r ON r.Id = ue.ResourceId
WHERE ue.ResourceManagerId = '{1}';
", resourceManagerId, resourceManagerId);
        }

        /// <summary>
        /// Doubling single quotes lets the value sit inside a '...' literal. A null stays null,
        /// which string.Format writes as an empty string, giving ''.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
        
        /// <summary>
        /// Builds SQL that calculates capacity/hours and records the data in the table at the level of individual UE records 
        /// (the overload count is not calculated here).
        /// </summary>
        private static string GetPopulateUtilizationExceptionsByResource(Guid resourceManagerId, 
                                                                          IEnumerable<IDailyAllocationByDemandQueryProvider> providers,
                                                                          decimal capacityThreshold,
                                                                          bool includeSysNonWorkingDays)
        {
            // First statement: all provider demand queries are combined with UNION ALL and summed
            // per resource and date. A row is kept if the date is a non-working day, capacity is
            // zero, or Hours*100/DailyCapacity reaches the threshold. For example, capacity 8 and
            // 10 hours give Utilization 125 and AvailableHours -2, kept at a threshold of 100. On
            // a non-working day Utilization is 0 and AvailableHours is -Hours. Details: calendar
            // demand collapses to one row per resource and date with a fixed type and an all-zero
            // EntityId. Other demand is grouped by type and entity, and the two parts are joined
            // with UNION only when both exist.
            return string.Format(@"
WITH CTE(ResourceId, [Date], [Hours]) AS
(
    SELECT grp.ResourceId, grp.DemandDate 'Date', CAST(SUM(grp.Hours) AS NUMERIC(12,5)) 'Hours'
    FROM
    (
    {0}
    ) grp
    GROUP BY grp.ResourceId,
             grp.DemandDate
)
     INSERT INTO [WorkforcePlanning].[UtilizationExceptions]
                (ResourceManagerId,
                 ResourceId,
                 [Date],
                 Utilization,
                 AvailableHours,
                 NonWorkingDay)
     SELECT '{1}',
            CTE.ResourceId,
            CTE.Date,
            CASE
                WHEN rnwd.NonWorkingDate IS NOT NULL
                THEN 0
                WHEN r.DailyCapacity = 0
                THEN 0
                ELSE CAST([Hours] * 100 / r.DailyCapacity AS NUMERIC(12, 5))
            END Utilization,
            CASE
                WHEN rnwd.NonWorkingDate IS NOT NULL
                THEN -[Hours]
                ELSE r.DailyCapacity - [Hours] 
            END AvailableHours,
            CASE
                WHEN rnwd.NonWorkingDate IS NOT NULL
                THEN 0x1
                ELSE 0x0
            END NonWorkingDay
     FROM CTE
          INNER JOIN @Resources r ON CTE.ResourceId = r.Id
          LEFT OUTER JOIN [dbo].ResourceNonWorkingDays rnwd ON CTE.ResourceId = rnwd.ResourceId
                                                         AND CTE.Date = rnwd.NonWorkingDate
     WHERE rnwd.NonWorkingDate IS NOT NULL
           OR r.DailyCapacity = 0
           OR CAST([Hours] * 100 / DailyCapacity AS NUMERIC(12, 5)) >= {2};

WITH CTEDetails(ResourceId, [Date], [Type], [EntityId], [Hours]) AS
(
    {3}
    {4}
)

     INSERT INTO [WorkforcePlanning].[UtilizationExceptionDetails]
     SELECT '{5}',
            CTEDetails.ResourceId,
            CTEDetails.[Date],
            CTEDetails.[Type],
            CTEDetails.[EntityId],
            CTEDetails.[Hours]
     FROM CTEDetails
     INNER JOIN [WorkforcePlanning].[UtilizationExceptions] ue WITH (NOLOCK)
        ON ue.ResourceManagerId = '{6}'
            AND ue.ResourceId = CTEDetails.ResourceId
            AND ue.[Date] = CTEDetails.[Date]


    INSERT INTO [WorkforcePlanning].[InitializedResources]
    SELECT '{7}',
           r.Id
    FROM @Resources r
    LEFT OUTER JOIN [WorkforcePlanning].[InitializedResources] ir WITH (NOLOCK) ON ir.ResourceManagerId = '{8}' 
                                                                AND ir.ResourceId = r.Id
    WHERE ir.ResourceId IS NULL;
", string.Join("UNION ALL" + Environment.NewLine, providers.Select(x => x.GetDemandQuery(includeSysNonWorkingDays))),
resourceManagerId,
capacityThreshold.ToString(CultureInfo.InvariantCulture),
providers.Any(x => x.DemandType == DemandType.Calendar) ?
@"SELECT grp.ResourceId, grp.DemandDate [Date], 'CAL' [TYPE], '00000000-0000-0000-0000-000000000000' [EntityId], CAST(SUM(grp.Hours) AS NUMERIC(12,5)) [Hours]
    FROM
    (
    " + string.Join("UNION ALL" + Environment.NewLine, 
            providers.Where(x => x.DemandType == DemandType.Calendar)
                     .Select(x => x.GetDemandQuery(includeSysNonWorkingDays))) + @"
    ) grp
    GROUP BY grp.ResourceId,
             grp.DemandDate"
    : string.Empty,
providers.Any(x => x.DemandType != DemandType.Calendar) ? 
@"
    " + (providers.Any(x => x.DemandType == DemandType.Calendar) ? "UNION" : string.Empty) + @"
    SELECT grp.ResourceId, grp.DemandDate 'Date', grp.[Type] [TYPE], grp.EntityId, CAST(SUM(grp.Hours) AS NUMERIC(12,5)) 'Hours'
    FROM
    (
    " + string.Join("UNION ALL" + Environment.NewLine, 
            providers.Where(x => x.DemandType != DemandType.Calendar)
                     .Select(x => x.GetDemandQuery(includeSysNonWorkingDays))) + @"
    ) grp
    GROUP BY grp.ResourceId,
             grp.DemandDate,
             grp.[Type],
             grp.EntityId " : string.Empty,
resourceManagerId,
resourceManagerId,
resourceManagerId,
resourceManagerId);
        }
        
        /// <summary>
        /// Full rebuild for the given resources: every stored exception for the manager is deleted
        /// first, including those of resources not passed in.
        /// </summary>
        public string GetPopulateUtilizationExceptionsQuery(Guid resourceManagerId, 
                                                             DemandType demandType,
                                                             decimal capacityThreshold,
                                                             bool includeSysNonWorkingDays,
                                                             params CriteriaMember[] resources) 
        {
            if (resources == null)
            {
                throw new ArgumentException("resources");
            }

            // Rejected here as well because None has no set flags, so no provider could be found
            // for it.
            if (demandType == DemandType.None)
            {
                throw new ArgumentException("demandType");
            }

            return GetPopulateUtilizationExceptionsQuery(resourceManagerId, 
                                                          demandType, 
                                                          capacityThreshold, 
                                                          includeSysNonWorkingDays, 
                                                          GetUtilizationExceptionsCleanupAllSql, 
                                                          resources);

        }

        /// <summary>
        /// Incremental rebuild for the impacted members only: their old rows are deleted through
        /// the targeted cleanup, and rows of other resources under the same manager are left in
        /// place.
        /// </summary>
        public string GetPopulateUtilizationExceptionsQuery(CriteriaImpact criteriaImpact)
        {
            if (criteriaImpact == null)
            {
                throw new ArgumentException("criteriaImpact");
            }

            // An empty Guid would produce deletes and inserts keyed to the all-zero manager id, so
            // it is rejected.
            if (criteriaImpact.ResourceManager == default(Guid))
            {
                throw new ArgumentException("ResourceManager");
            }

            if (criteriaImpact.ImpactedMembers == null || !criteriaImpact.ImpactedMembers.Any())
            {
                throw new ArgumentException("ImpactedMembers");
            }

            // Built from the two commit flags. If neither is set the value stays None, and the
            // private builder throws ArgumentException("demandType").
            var demandType = DemandType.None;
            if (criteriaImpact.CommitDemandCalendar)
            {
                demandType |= DemandType.Calendar;
            }

            if (criteriaImpact.CommitDemandTaskAssignment)
            {
                demandType |= DemandType.TaskAssignment;
            }
            
            return GetPopulateUtilizationExceptionsQuery(criteriaImpact.ResourceManager,
                                                          demandType,
                                                          criteriaImpact.OverbookedThreshold,
                                                          criteriaImpact.IncludeSysNonWorkingDays,
                                                          GetUtilizationExceptionsCleanupSql,
                                                          criteriaImpact.ImpactedMembers.ToArray());
            
        }

        /// <summary>
        /// Returns one result set of exceptions with resource names, filtered through
        /// FT_GetCriteriaMembers and, when managedResourceId is not the empty Guid, to that one
        /// resource. With includeDetails, two more result sets follow: non-working-day descriptions
        /// per detail date, and detail rows with a customer name when the type is 'CUS', otherwise
        /// ''.
        /// </summary>
        public string GetUtilizationExceptionsQuery(Guid resourceManagerId, string language, bool itd, Guid managedResourceId = default(Guid), bool includeDetails = false)
        {
            // Escaped once and reused for all three lookup placeholders in the details block; the
            // Guids need no escaping because their formatted text holds no quotes.
            var escapedLanguage = EscapeSqlLiteral(language);
            // The details block is formatted first with its own placeholder numbers and is then
            // inserted whole as {3}, so its braces are never re-read by the outer Format.
            // @VOCFeature becomes 1 when the manager's resource id has one of the listed feature
            // codes directly or through a role. The calendar text then shows the real
            // non-working-day description when @VOCFeature is 1 or when the day belongs to the
            // manager's own resource; otherwise it shows the @NWDPCId lookup string. When itd is
            // true, 0x01 is passed to each lookup, otherwise 0x00.
            return string.Format(@"
                SELECT ue.ResourceManagerId,
                       ue.ResourceId,
                       ue.Date,
                       ue.NonWorkingDay,
                       ue.Utilization,
                       ue.AvailableHours,
                       r.FullName ResourceName
                FROM [WorkforcePlanning].[UtilizationExceptions] ue WITH(NOLOCK)
                     INNER JOIN Resources r WITH(NOLOCK) ON ue.ResourceId = r.ResourceId
                     INNER JOIN [WorkforcePlanning].FT_GetCriteriaMembers('{0}') cm
                         ON cm.ResourceManagerId = ue.ResourceManagerId
                         AND cm.ResourceId = ue.ResourceId
                WHERE ue.ResourceManagerId = '{1}'
                    {2} 
                ;

                {3}
                ;
            ", resourceManagerId, 
            resourceManagerId, 
            managedResourceId == default(Guid) ? string.Empty : string.Format(" AND ue.ResourceId = '{0}'", managedResourceId),
            !includeDetails ? 
                string.Empty :
                string.Format(@"
					DECLARE @VOCFeature BIT = 0x00, @CalendarPCId NVARCHAR(1024), @SystemPCId NVARCHAR(1024), @NWDPCId NVARCHAR(1024);
					SELECT @CalendarPCId = [dbo].[F_GetStringLookUp]('{0}', 57419, {1});
                    SELECT @SystemPCId = [dbo].[F_GetStringLookUp]('{2}', 57420, {3});
                    SELECT @NWDPCId = [dbo].[F_GetStringLookUp]('{4}', 57421, {5});
                    IF EXISTS ( SELECT  TOP 1 1
								FROM   ResourceFeature WITH (NOLOCK)
								WHERE  FeatureCode IN ('DOC', 'MOC', 'VOC')
									AND ResourceID = '{6}'
								UNION ALL
								SELECT TOP 1 1
								FROM   Resources R WITH (NOLOCK)
								INNER JOIN ResourceRole RR WITH (NOLOCK) ON R.ResourceID = RR.ResourceID
									AND R.ResourceID = '{7}'
									AND R.Deleted = 0x0
								INNER JOIN RoleFeature RF WITH (NOLOCK) ON RR.RoleID = RF.RoleID
									AND RF.FeatureCode IN ('DOC', 'MOC', 'VOC'))
					BEGIN
						SET @VOCFeature = 0x1;
					END
                    SELECT DISTINCT cm.ResourceManagerId,
                              cm.ResourceId,
                              ued.Date,
                               CASE WHEN nwd.IsCalendar IS NULL
                                    THEN ''
                                    ELSE CASE WHEN nwd.IsCalendar = 0
										  THEN CONCAT(@SystemPCId, ' ', nwd.[Description])
										  ELSE CONCAT(@CalendarPCId, ' ', CASE WHEN @VOCFeature = 0x01 OR nwd.ResourceId = '{8}' 
                                                                              THEN nwd.[Description] 
                                                                              ELSE @NWDPCId 
                                                                         END)
									    END 
							   END NWDDetails,
							   nwd.IsCalendar
                     FROM [WorkforcePlanning].[UtilizationExceptionDetails] ued WITH(NOLOCK)
                         INNER JOIN [WorkforcePlanning].FT_GetCriteriaMembers('{9}') cm
                             ON cm.ResourceManagerId = ued.ResourceManagerId
                             AND cm.ResourceId = ued.ResourceId
					 LEFT OUTER JOIN ResourceNonWorkingDaysWithDescription nwd WITH(NOLOCK)
						 ON ued.ResourceId = nwd.ResourceId
							AND ued.Date = nwd.NonWorkingDate
                WHERE ued.ResourceManagerId = '{10}'
                      {11}
                ORDER BY ued.Date,
                        nwd.IsCalendar
                    ;
                    SELECT ued.ResourceManagerId,
                              ued.ResourceId,
                              ued.Date,
                              ued.[Type],
                              ued.[Hours],
                              ued.EntityId,
                           CASE WHEN c.Name IS NULL THEN '' ELSE c.Name END AS Name
                    FROM [WorkforcePlanning].[UtilizationExceptionDetails] ued WITH(NOLOCK)
                         INNER JOIN [WorkforcePlanning].FT_GetCriteriaMembers('{12}') cm
                             ON cm.ResourceManagerId = ued.ResourceManagerId
                             AND cm.ResourceId = ued.ResourceId
                         LEFT OUTER JOIN Customer c WITH (NOLOCK) ON c.CustomerId = ued.EntityId AND ued.Type = 'CUS'
                    WHERE ued.ResourceManagerId = '{13}'
                        {14}",
				escapedLanguage,
				itd ? "0x01" : "0x00", 
				escapedLanguage, 
				itd ? "0x01" : "0x00", 
				escapedLanguage,
				itd ? "0x01" : "0x00", 
                resourceManagerId,
                resourceManagerId,
                resourceManagerId,
                resourceManagerId,
                resourceManagerId,
                managedResourceId == default(Guid) ? string.Empty : string.Format(" AND ued.ResourceId = '{0}'", managedResourceId),
                resourceManagerId,
                resourceManagerId,
                managedResourceId == default(Guid) ? string.Empty : string.Format(" AND ued.ResourceId = '{0}'", managedResourceId))
                );
          
        }
    }
}
