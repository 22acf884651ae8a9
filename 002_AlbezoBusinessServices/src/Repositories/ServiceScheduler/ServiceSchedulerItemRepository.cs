/*
 * Loads the scheduler items for one resource's scheduling window in a single database round trip
 * and turns them into item models with their distributions attached. GetItems checks its arguments
 * and runs one SQL batch that returns two result sets. It reads them in order: first the timed
 * distribution rows, grouped by their owning entity, then the calendar and task assignment
 * entities themselves. Each entity row becomes a ServiceSchedulerItemModel built around its group
 * of distributions, and its other columns are stored as named attributes.
 */
namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    #region

    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Albezo.CommonServices;
    using CommonServices.Extensions;
    using CommonServices.Framework;
    using Dapper;
    using WebApi.Models;
    using WebApi.Models.ServiceScheduler;

    #endregion

    /// <summary>
    ///     Represents a Service Scheduler Item Repository
    /// </summary>
    /// <seealso cref="IServiceSchedulerItemRepository" />
    public class ServiceSchedulerItemRepository : IServiceSchedulerItemRepository
    {
        #region Constants

        private const string GetSchedulerItemsQuery = @"
DECLARE @StartDate DATETIME,
        @EndDate DATETIME,
		@NormalizedTimeZone NVARCHAR(3) = '000';
SELECT	@StartDate = DATEADD(DAY, @UTCOffsetStart, CAST(UTCOffsetDate AS DATETIME)),
        @EndDate = DATEADD(SECOND, -1, DATEADD(DAY, @UTCOffsetEnd+1, CAST(UTCOffsetDate AS DATETIME)))
FROM [~ServiceSchedulerSettings] WITH (NOLOCK);

DECLARE @ResourceDSTBreakdown TABLE (ResourceId UNIQUEIDENTIFIER, 
									 StartTime DATETIME,
									 EndTime DATETIME,
									 UTCOffset NUMERIC(4, 2));
WITH CTE (ResourceId)
	AS (SELECT c.ResourceId
		FROM [~ServiceSchedulerCalendarDistribution] dd WITH (NOLOCK) 
		INNER JOIN [~ServiceSchedulerCalendar] c WITH (NOLOCK) 
			ON dd.AvailabilityId = c.AvailabilityId
		WHERE dd.StartTime BETWEEN @StartDate AND @EndDate
		UNION
		SELECT ta.ResourceId
		FROM [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK) 
		INNER JOIN [~ServiceSchedulerTaskAssignments] ta WITH (NOLOCK) 
			ON dd.TaskAssignmentId = ta.TaskAssignmentId
		WHERE dd.StartTime BETWEEN @StartDate AND @EndDate
	   )
INSERT INTO @ResourceDSTBreakdown
SELECT	ct.ResourceId,
		f.UTCStartTime,
		f.UTCEndTime,
		f.Offset
FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
INNER JOIN CTE ct ON r.ResourceId = ct.ResourceId
CROSS APPLY dbo.FT_UtcToLocalOffsets(CASE WHEN @TimeZone = @NormalizedTimeZone THEN r.TimeZone ELSE @TimeZone END, DATEADD(DAY, -1, @StartDate), DATEADD(DAY, 1, @EndDate)) f 
WHERE	r.TimeZone != '';

WITH CTE (Id, EntityId, UTCStartTime, UTCEndTime, StartTime, Duration, Effort, Enforced, ScheduledById)
AS (SELECT  dd.Id,
			dd.AvailabilityId, 
			dd.StartTime, 
            dd.EndTime,
			DATEADD(MINUTE, r.UTCOffset*60, dd.StartTime),
			DATEDIFF(MINUTE, dd.StartTime, dd.EndTime),
			dd.Effort, 
			CAST(0 AS BIT),
			NULL ScheduledById
	FROM    @ResourceDSTBreakdown r
	INNER JOIN [~ServiceSchedulerCalendar] c WITH (NOLOCK) 
			ON r.ResourceId = c.ResourceId
	INNER JOIN [~ServiceSchedulerCalendarDistribution] dd WITH (NOLOCK) 
			ON c.AvailabilityId = dd.AvailabilityId
			AND dd.StartTime BETWEEN r.StartTime AND r.EndTime
			AND dd.StartTime BETWEEN @StartDate AND @EndDate
	UNION ALL  
	SELECT  dd.Id,
			dd.TaskAssignmentId, 
			dd.StartTime, 
            dd.EndTime,
			DATEADD(MINUTE, r.UTCOffset*60, dd.StartTime),
			DATEDIFF(MINUTE, dd.StartTime, dd.EndTime),
			dd.Effort, 
			dd.Enforced,
			dtd.CreatedBy
	FROM    @ResourceDSTBreakdown r
	INNER JOIN [~ServiceSchedulerTaskAssignments] t WITH (NOLOCK)
					ON r.ResourceId = t.ResourceId
	INNER JOIN [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK)
			ON t.TaskAssignmentId = dd.TaskAssignmentId
			AND dd.StartTime BETWEEN r.StartTime AND r.EndTime
			AND dd.StartTime BETWEEN @StartDate AND @EndDate
	CROSS APPLY ( SELECT MAX(ID) MAXID
				  FROM DemandItems di WITH (NOLOCK)
				  WHERE di.EntityId = t.TaskAssignmentId
				) tt
	INNER JOIN DailyTimeDistribution dtd WITH (NOLOCK) ON tt.MAXID = dtd.ID AND dd.StartTime = dtd.UTCStartTime
  ) 
SELECT	t.Id, 
		t.EntityId, 
		t.UTCStartTime, 
		t.UTCEndTime,
		t.StartTime, 
		DATEADD(MINUTE, t.Duration, t.StartTime) AS EndTime,
		t.Effort, 
		t.Enforced, 
		t.ScheduledById,
		ISNULL(res.Name, '') ScheduledBy,
		'' AS UserAction
FROM CTE t
LEFT OUTER JOIN Resources res WITH (NOLOCK) ON res.ResourceId = t.ScheduledById
ORDER BY StartTime;

SELECT  c.AvailabilityId EntityId, 
        c.ResourceId, 
        c.AvailabilityId ParentId, 
		c.Description Name,
        'Calendar' EntityType, 
		c.Committed,
		ra.Flexible,
		CASE WHEN ra.NonWorkingDay = 0 THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END NonWorkingDay, 
		ra.FullDay, 
		0x00 AS Editable,
		NULL ProjectId,
		'' Project,
		NULL CustomerId,
		'' Customer
FROM    [~ServiceSchedulerCalendar] c WITH (NOLOCK) 
INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON c.AvailabilityId = ra.AvailabilityId
WHERE   EXISTS(SELECT TOP 1 1 FROM [~ServiceSchedulerCalendarDistribution] dd WITH (NOLOCK)
               WHERE dd.AvailabilityId = c.AvailabilityId 
                 AND dd.StartTime BETWEEN @StartDate AND @EndDate)
UNION ALL
SELECT  TaskAssignmentId EntityId, 
        ResourceId, 
        t.TaskId ParentId, 
		TaskName,
        'TaskAssignment' EntityType,
		Committed,
		0x00 AS Flexible,
		CAST(0 AS BIT) NonWorkingDay, 
        0x00 AS FullDay, 
		Editable,
		p.ProjectId,
		p.Name Project,
		c.CustomerId,
		c.Name Customer
FROM    [~ServiceSchedulerTaskAssignments] t WITH (NOLOCK)
INNER JOIN Tasks ts WITH (NOLOCK) ON ts.TaskId = t.TaskId
INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = ts.ProjectId
INNER JOIN Customer c WITH (NOLOCK) ON c.CustomerId = p.CustomerId
WHERE   EXISTS(SELECT TOP 1 1 FROM [~ServiceSchedulerTaskAssignmentsDistribution] dd WITH (NOLOCK)
               WHERE dd.TaskAssignmentId = t.TaskAssignmentId 
                 AND dd.StartTime BETWEEN @StartDate AND @EndDate);
";
        #endregion

        /// <summary>
        /// Supplies a new connection for each GetItems call, and the repository holds no connection
        /// between calls.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        ///     Initializes a new instance of the <see cref="ServiceSchedulerItemRepository" /> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        /// <exception cref="System.ArgumentNullException">Thrown when <paramref name="connectionProvider"/> is null.</exception>
        public ServiceSchedulerItemRepository(IConnectionProvider connectionProvider)
        {
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        /// <summary>
        ///     Gets the items.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="timeZone">The time zone.</param>
        /// <param name="utcOffsetStart">The UTC offset start.</param>
        /// <param name="utcOffsetEnd">The UTC offset end.</param>
        /// <returns>IEnumerable{ServiceSchedulerItemModel}</returns>
        /// <exception cref="System.ArgumentOutOfRangeException">
        ///     timeZone
        ///     or
        ///     utcOffsetEnd
        /// </exception>
        public IEnumerable<ServiceSchedulerItemModel> GetItems(Guid resourceId, string timeZone, int utcOffsetStart, int utcOffsetEnd)
        {
            resourceId.ArgumentIsNotNull("resourceId");
            timeZone.ArgumentIsNotNull("timeZone");
            utcOffsetStart.ArgumentIsNotNull("utcOffsetStart");
            utcOffsetEnd.ArgumentIsNotNull("utcOffsetEnd");

            // The '000' value that the SQL compares against, which selects each resource's own
            // zone, fits within this four-character limit.
            if (timeZone.Length > 4)
            {
                throw new ArgumentOutOfRangeException("timeZone");
            }

            // Equal offsets are accepted and give a one-day window, and only a start after the end
            // is rejected, reported against utcOffsetEnd.
            if (utcOffsetStart > utcOffsetEnd)
            {
                throw new ArgumentOutOfRangeException("utcOffsetEnd");
            }

            // The connection is disposed when this block ends, so both result sets are read and
            // materialized inside it.
            using (var connection = this._connectionProvider.GetConnection())
            {
                // The property names match the @TimeZone, @UTCOffsetStart and @UTCOffsetEnd
                // parameters in the SQL, which Dapper binds by name.
                var query = new
                {
                    TimeZone = timeZone,
                    UTCOffsetStart = utcOffsetStart,
                    UTCOffsetEnd = utcOffsetEnd
                };

                using (var multiple = connection.QueryMultiple(GetSchedulerItemsQuery.ParseQueryForTempDb(resourceId, AlbezoEntity.ServiceSchedulerResource, true), query))
                {
                    // The first result set has one row per distribution. StartTime is the UTC
                    // start shifted by the offset of the period it falls in, so 5.5 hours adds 330
                    // minutes, and EndTime adds the UTC duration to that local start. Task
                    // assignment rows take ScheduledById from the DailyTimeDistribution row that
                    // matches the assignment's highest DemandItems ID and its UTC start.
                    var distributions = multiple.Read(true).Select(x =>
                    {
                        var distribution = new ServiceSchedulerDistributionModel
                        {
                            Id = x.Id,
                            StartTime = x.StartTime,
                            EndTime = x.EndTime,
                            UTCStartTime = x.UTCStartTime,
                            UTCEndTime = x.UTCEndTime
                        };

                        // These three attributes are added to every distribution, and calendar
                        // rows always carry Enforced false.
                        distribution.Attributes.Add("Effort", x.Effort);
                        distribution.Attributes.Add("Enforced", x.Enforced);
                        distribution.Attributes.Add("UserAction", x.UserAction);

                        // Calendar distributions have a null ScheduledById, so only task
                        // assignment distributions get ScheduledBy, whose name is empty when no
                        // Resources row matches.
                        if (x.ScheduledById != null)
                        {
                            distribution.Attributes.Add("ScheduledBy", CreateListAttributeValue(x.ScheduledBy, x.ScheduledById));
                        }

                        // Pairs each distribution with its owning calendar or task assignment id
                        // so that ToLookup can group them, and each group keeps the SQL's
                        // StartTime order.
                        return new
                        {
                            EntityId = (Guid)x.EntityId,
                            Distributions = distribution
                        };
                    }).ToLookup(x => x.EntityId, x => x.Distributions);

                    // The second result set must be read after the first because the grid reader
                    // returns sets in order. It lists entities with a distribution starting in the
                    // window. An entity with no group in the lookup, such as one whose resource
                    // has an empty TimeZone, gets an empty distribution sequence, because the
                    // lookup indexer returns an empty sequence for a missing key.
                    return multiple.Read(true)
                                   .Select(x =>
                                   {
                                       // EntityType holds the literal 'Calendar' or
                                       // 'TaskAssignment' from the SQL, so both names must exist
                                       // in AlbezoEntity or Enum.Parse throws.
                                       var item = new ServiceSchedulerItemModel(distributions[x.EntityId])
                                       {
                                           EntityId = x.EntityId,
                                           ResourceId = x.ResourceId,
                                           ParentId = x.ParentId,
                                           EntityType = (AlbezoEntity)Enum.Parse(typeof(AlbezoEntity), x.EntityType)
                                       };

                                       // Flexible and FullDay come from ResourceAvailability for
                                       // calendars and are zero for task assignments, Editable is
                                       // zero for calendars, and a calendar's NonWorkingDay is
                                       // true for any non-zero source value.
                                       item.Attributes.Add("Name", x.Name);
                                       item.Attributes.Add("Committed", x.Committed);
                                       item.Attributes.Add("Flexible", x.Flexible);
                                       item.Attributes.Add("NonWorkingDay", x.NonWorkingDay);
                                       item.Attributes.Add("FullDay", x.FullDay);
                                       item.Attributes.Add("Editable", x.Editable);

                                       // Calendar rows have null ProjectId and CustomerId, so
                                       // Project and Customer are added only to task assignment
                                       // items.
                                       if (x.ProjectId != null)
                                       {
                                           item.Attributes.Add("Project", CreateListAttributeValue(x.Project, x.ProjectId));
                                       }

                                       if (x.CustomerId != null)
                                       {
                                           item.Attributes.Add("Customer", CreateListAttributeValue(x.Customer, x.CustomerId));
                                       }

                                       return item;
                                   })
                                   .ToList();
                }
            }
        }

        /// <summary>
        /// Wraps one name and id into a one-element list, the shape used for the ScheduledBy,
        /// Project and Customer attributes.
        /// </summary>
        private IList<IdentityModel<Guid>> CreateListAttributeValue(string name, Guid id)
        {
            return new List<IdentityModel<Guid>> { new IdentityModel<Guid> { Id = id, Name = name } };
        }
    }
}
