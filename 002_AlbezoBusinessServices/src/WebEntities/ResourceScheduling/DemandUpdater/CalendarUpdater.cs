/*
 * Rewrites calendar availability in ResourceAvailability from staged calendar demand and reports
 * which calendar entries were updated or deleted. Save checks the execution context and stores it
 * in a field. SaveCalendar then runs one SQL batch through a Dapper connection, passing the
 * context's resource id. The batch turns each changed calendar item's daily distribution into runs
 * of consecutive days with equal effort. It inserts new ResourceAvailability rows for inserted
 * items and split-off runs, writes the earliest run back onto the existing row, and deletes rows
 * whose item was updated to zero planned hours. Its final result set becomes DemandChange values.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    /// <summary>
    /// Calendar demand updater.
    /// </summary>
    public class CalendarUpdater : IDemandUpdater
    {
        #region Private Constants

        private const string SaveCalendarQuery = @"
            DECLARE @PNDUnit		CHAR(1)		= 'H',
					@PNDUnitDays	CHAR(1)		= 'D',
				
					@CalendarType	VARCHAR(3)	= 'CAL',
					@UserActionInsert	VARCHAR(1)	= 'I',
					@UserActionUpdate	VARCHAR(1)	= 'U',
					@Now			DATETIME	= GETDATE(),

					@EarliestStart	DATETIME	= CONVERT(DATETIME, '01/01/1900 00:00:00 AM', 101);

			DECLARE @Calendar TABLE
			(
				ResourceId		UNIQUEIDENTIFIER,
				EntityId		UNIQUEIDENTIFIER,
				CalendarId		UNIQUEIDENTIFIER,
				StartDate		DATE,
				EndDate			DATE,
				Effort			NUMERIC(12,5)	DEFAULT 0,
				StartTime		DATETIME
			);

			DECLARE @CalendarDemand TABLE
			(
				Id				INT IDENTITY(1,1),
				ResourceId		UNIQUEIDENTIFIER,
				EntityId		UNIQUEIDENTIFIER,
				DemandDate		DATE,
				Effort			NUMERIC(12,5)	DEFAULT 0
			);

			DECLARE @CalendarEntity TABLE
			(
				Id				INT IDENTITY(1,1),
				DemandId		INT,
				ResourceId		UNIQUEIDENTIFIER,
				EntityId		UNIQUEIDENTIFIER,
				StartDate		DATE,
				EndDate			DATE,
				Effort			NUMERIC(12,5)	DEFAULT 0
			);

			SELECT @PNDUnit = PNDUnit
			FROM	[~RSWSettings] WITH (NOLOCK);

			/*----------------------------------------------------------------------------------------------------------------------
				Stores calendar effort that have been changed.
			----------------------------------------------------------------------------------------------------------------------*/

			INSERT INTO @CalendarDemand
			(
				ResourceId, 
				EntityId,
				DemandDate, 
				Effort
			)

				SELECT	i.Resource_Name_Id,
						dd.EntityId, 
						dd.DemandDate, 

						CASE WHEN @PNDUnit = @PNDUnitDays THEN dd.Effort * i.ConversionToDay
							ELSE dd.Effort
						END
				FROM	[~ResourceDemandItems] i WITH(NOLOCK)
					INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK)
						ON	i.Item_Name_Id = dd.EntityId
						AND	dd.Effort <> 0
				WHERE	i.EntityType = @CalendarType
						AND i.UserAction IN (@UserActionInsert, @UserActionUpdate)
						AND i.Item_PlannedHours <> 0
				ORDER BY i.Resource_Name_Id, i.Item_Name_Id, dd.DemandDate;
					
			/*----------------------------------------------------------------------------------------------------------------------
				Gathers calendar that have same effort on consecutive dates.
			----------------------------------------------------------------------------------------------------------------------*/

			INSERT INTO @CalendarEntity
			(
				DemandId,
				ResourceId,
				EntityId,
				StartDate,
				EndDate,
				Effort
			)
				--get start date of a periodic calendar
				SELECT	d.Id,
						d.ResourceId,
						d.EntityId,
						d.DemandDate,
						NULL,
						d.Effort
				FROM	@CalendarDemand d
				WHERE	EXISTS
					(
						SELECT	TOP 1 1 
						FROM	@CalendarDemand d2
						WHERE	d.EntityId = d2.EntityId
								AND	DATEDIFF(d, d.DemandDate, d2.DemandDate) = 1
								AND d.Effort = d2.Effort
					)
						--start date of a periodic calendar has no lower demand date
					AND NOT EXISTS
					(
						SELECT	TOP 1 1 
						FROM	@CalendarDemand d2
						WHERE	d.EntityId = d2.EntityId
								AND	DATEDIFF(d, d2.DemandDate, d.DemandDate) = 1
								AND d.Effort = d2.Effort
					)

				UNION

				--get end date of a periodic calendar
				SELECT	d.Id,
						d.ResourceId,
						d.EntityId,
						NULL,
						d.DemandDate,
						d.Effort
				FROM	@CalendarDemand d
				WHERE	EXISTS
					(
						SELECT	TOP 1 1 
						FROM	@CalendarDemand d2
						WHERE	d.EntityId = d2.EntityId
								AND	DATEDIFF(d, d2.DemandDate, d.DemandDate) = 1
								AND d.Effort = d2.Effort
					)
						--end date of a periodic calendar has no greater demand date
					AND NOT EXISTS
					(
						SELECT	TOP 1 1 
						FROM	@CalendarDemand d2
						WHERE	d.EntityId = d2.EntityId
								AND	DATEDIFF(d, d.DemandDate, d2.DemandDate) = 1
								AND d.Effort = d2.Effort
					)
				ORDER BY d.ResourceId, d.EntityId, d.Id;


			WITH calendar (ResourceId, EntityId, StartTime) AS
			(
				SELECT	i.Resource_Name_Id,
						i.Item_Name_Id,
						ISNULL(ra.StartTime
								, ISNULL(re.StartWorkDay
											, @EarliestStart
										)
								)
				FROM	[~ResourceDemandItems] i WITH(NOLOCK)
				INNER JOIN ResourceAvailability ra WITH(NOLOCK)
					ON	(
							i.UserAction = @UserActionInsert AND ra.AvailabilityId = i.OriginalItem_Name_Id
						)
						OR
						(
							i.UserAction = @UserActionUpdate AND ra.AvailabilityId = i.Item_Name_Id
						)
				LEFT JOIN ResourceExtension re WITH(NOLOCK)
					ON	i.Resource_Name_Id = re.ResourceId

				WHERE	i.EntityType = @CalendarType
						AND i.Item_PlannedHours <> 0
			)
			/*----------------------------------------------------------------------------------------------------------------------
				Retrieves the periodic calendar by start date and end date (in case if the calendar spans > 1 day).
			----------------------------------------------------------------------------------------------------------------------*/

			INSERT INTO @Calendar
			(
				ResourceId, 
				EntityId, 
				CalendarId,
				StartDate,
				EndDate,
				Effort,
				StartTime
			)
				SELECT	c.ResourceId,
						c.EntityId,
						c.EntityId,
						d.DemandDate,
						d.DemandDate,
						d.Effort,
						c.StartTime
				FROM	calendar c
				INNER JOIN @CalendarDemand d
					ON	c.ResourceId = d.ResourceId
						AND c.EntityId = d.EntityId
						AND	NOT EXISTS
					(
						SELECT	TOP 1 1 
						FROM	@CalendarDemand d2
						WHERE	d.EntityId = d2.EntityId
								AND	DATEDIFF(d, d2.DemandDate, d.DemandDate) = 1
								AND d.Effort = d2.Effort
					)
					AND NOT EXISTS
					(
						SELECT	TOP 1 1 
						FROM	@CalendarDemand d2
						WHERE	d.EntityId = d2.EntityId
								AND	DATEDIFF(d, d.DemandDate, d2.DemandDate) = 1
								AND d.Effort = d2.Effort
					)

				UNION

				SELECT	ce.ResourceId,
						ce.EntityId,
						ce.EntityId,
						ce.StartDate,
						ce2.EndDate,
						ce.Effort,
						c.StartTime
				FROM	calendar c
				INNER JOIN @CalendarEntity ce
					ON	c.ResourceId = ce.ResourceId
						AND c.EntityId = ce.EntityId

				INNER JOIN @CalendarEntity ce2
					ON	ce.EntityId = ce2.EntityId
					AND ce.ResourceId = ce2.ResourceId
					AND	ce.Effort = ce2.Effort
					AND ce.Effort > 0
					AND	ce.EndDate IS NULL
					AND ce2.StartDate IS NULL
					AND (ce2.Id-ce.Id) = 1;

			/*----------------------------------------------------------------------------------------------------------------------
				Assigns new CalendarId to calendar that are splitted due to different effort on consecutive dates. 
			----------------------------------------------------------------------------------------------------------------------*/

			UPDATE	@Calendar
				SET	CalendarId = NEWID()
			FROM	@Calendar c
			WHERE	EXISTS
					(
						SELECT TOP 1 1 
						FROM	@Calendar c2
						WHERE	c.ResourceId = c2.ResourceId
								AND c.EntityId = c2.EntityId
								AND c.StartDate > c2.StartDate
					);

			/*----------------------------------------------------------------------------------------------------------------------
				Save new calendar:
					- new calendar created via re-assignment to resource.
					- existing calendar splitted due to different effort on consecutive dates or on different days.
			----------------------------------------------------------------------------------------------------------------------*/

			WITH newCalendar (CalendarId, EntityId, ResourceId) AS
			(
				SELECT	c.CalendarId,
						c.EntityId,
						c.ResourceId
				FROM	[~ResourceDemandItems] i WITH(NOLOCK)
				INNER JOIN @Calendar c
					ON	i.Item_Name_Id = c.EntityId
					AND i.Resource_Name_Id = c.ResourceId

				INNER JOIN ResourceAvailability ra WITH(NOLOCK)
					ON	i.OriginalItem_Name_Id = ra.AvailabilityId
				
				WHERE	i.EntityType = @CalendarType
						AND i.UserAction IN (@UserActionInsert)
				
				UNION

				SELECT	c.CalendarId,
						c.EntityId,
						c.ResourceId
				FROM	[~ResourceDemandItems] i WITH(NOLOCK)
				INNER JOIN @Calendar c
					ON	i.Item_Name_Id = c.EntityId
					AND i.Resource_Name_Id = c.ResourceId
					AND c.EntityId <> c.CalendarId

				INNER JOIN ResourceAvailability ra WITH(NOLOCK)
					ON	c.EntityId = ra.AvailabilityId
				
				WHERE	i.EntityType = @CalendarType
						AND i.UserAction IN (@UserActionUpdate)
			)
				INSERT INTO ResourceAvailability
				(
					ResourceId,
					AvailabilityId,
					Description,
					ResourceAvailabilityDate,
					Available,
					FullDay,
					AMOnly,
					PMOnly,
					StartTime,
					EndTime,
					Flexible,
					Comments,
					Overiden,
					OveridenBy,
					OveridenOn,
					OverideDescription,
					ProjectId,
					TaskId,
					CreatedOn,
					CreatedBy,
					UpdatedOn,
					UpdatedBy, 
					StartDate,
					EndDate,
					EngagementId,
					WeekendOn,
					Reference,
					ReferenceId,
					Locked,
					ResPlanningUpdated,
					MultidaysID,
					NonWorkingDay,
					ConversionToDay
				)
					SELECT	c.ResourceId,
							c.CalendarId,
							ra.Description,
							c.StartDate,
							ra.Available,

							CASE WHEN c.Effort = i.ConversionToDay THEN 1
								ELSE 0
							END AS FullDay,
							ra.AMOnly,
							ra.PMOnly,

							CASE WHEN c.Effort = i.ConversionToDay THEN NULL
								ELSE c.StartTime
							END AS StartTime,

							CASE WHEN c.Effort = i.ConversionToDay THEN NULL
								ELSE DATEADD(ss, c.Effort*3600, c.StartTime)
							END AS EndTime,

							ra.Flexible,
							ra.Comments,
							ra.Overiden,
							ra.OveridenBy,
							ra.OveridenOn,
							ra.OverideDescription,
							ra.ProjectId,
							ra.TaskId,
							@Now,
							@ResourceId,
							@Now, 
							@ResourceId,
							@Now,
							c.EndDate,
							ra.EngagementId,
							0x10	AS WeekendOn,
							ra.Reference,
							ra.ReferenceId,
							ra.Locked,
							ra.ResPlanningUpdated,
							ra.MultidaysID,
							ra.NonWorkingDay,
							i.ConversionToDay
					FROM	newCalendar nc
					INNER JOIN [~ResourceDemandItems] i WITH(NOLOCK)
						ON	i.Item_Name_Id = nc.EntityId
						AND i.Resource_Name_Id = nc.ResourceId
						AND i.EntityType = @CalendarType
						AND i.UserAction IN (@UserActionInsert, @UserActionUpdate)
					INNER JOIN @Calendar c
						ON	nc.CalendarId = c.CalendarId
					INNER JOIN ResourceAvailability ra WITH(NOLOCK)
						ON	i.OriginalItem_Name_Id = ra.AvailabilityId
						OR	c.EntityId = ra.AvailabilityId;
   

			/*----------------------------------------------------------------------------------------------------------------------
				Save existing calendar:
					- when existing calendar has more than one non-consecutive effort on different days,
					  the earliest effort is saved back to existing calendar while the rest of effort
					  that are on different days need to be splitted and stored individualy.
					  This is handled in the above INSERT statement.
			----------------------------------------------------------------------------------------------------------------------*/

			UPDATE	ResourceAvailability
				SET ResourceAvailabilityDate = c.StartDate,

					FullDay = 	CASE WHEN c.Effort = i.ConversionToDay THEN 1
										ELSE 0
								END,

					StartTime = CASE WHEN c.Effort = i.ConversionToDay THEN NULL
										ELSE c.StartTime
								END,

					EndTime = CASE WHEN c.Effort = i.ConversionToDay THEN NULL
										ELSE DATEADD(ss, c.Effort*3600, c.StartTime)
								END,
					WeekendOn = 0x10,
					ConversionToDay = i.ConversionToDay,
					UpdatedOn = @Now, 
					UpdatedBy = @ResourceId,
					StartDate = @Now,
					EndDate = c.EndDate
			FROM	[~ResourceDemandItems] i WITH(NOLOCK)
				INNER JOIN @Calendar c
					ON	i.Item_Name_Id = c.CalendarId
					AND i.Resource_Name_Id = c.ResourceId

				INNER JOIN ResourceAvailability ra WITH(NOLOCK)
					ON	i.Item_Name_Id = ra.AvailabilityId
			WHERE	i.EntityType = @CalendarType
					AND i.UserAction IN (@UserActionUpdate);

			/*----------------------------------------------------------------------------------------------------------------------
				Delete calendar that have been updated with 0 effort.
			--------------------------------------------------------------------------------------------------------------------*/

			DELETE	ResourceAvailability
			FROM	[~ResourceDemandItems] i WITH(NOLOCK)
				INNER JOIN ResourceAvailability ra WITH(NOLOCK)
					ON	i.Item_Name_Id = ra.AvailabilityId
					AND i.Resource_Name_Id = ra.ResourceId
			WHERE	i.EntityType = @CalendarType
					AND i.UserAction IN (@UserActionUpdate)
					AND i.Item_PlannedHours = 0;

			/*----------------------------------------------------------------------------------------------------------------------
				Get updated or deleted calendar.
			----------------------------------------------------------------------------------------------------------------------*/

			SELECT	i.Item_Name_Id AS EntityId,
					CASE WHEN i.Item_PlannedHours = 0 THEN CAST(1 AS BIT)
						ELSE CAST(0 AS BIT)
					END AS IsDeleted
			FROM	[~ResourceDemandItems] i WITH(NOLOCK)
			WHERE	i.EntityType = @CalendarType
					AND i.UserAction IN (@UserActionUpdate);";
        #endregion

        #region Members

        /// <summary>
        /// Supplies the connection on which SaveCalendar runs the whole batch; assigned once in the
        /// constructor.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
    /// <summary>
    /// Context of the latest Save call; SaveCalendar reads its ResourceId, so Save must assign it
    /// before calling SaveCalendar.
    /// </summary>
    private IExecutionContext _executionContext;

    #endregion

    #region Constructor

    /// <summary>
    /// Takes only the connection provider; the execution context arrives separately with each Save
    /// call.
    /// </summary>
    public CalendarUpdater(IConnectionProvider connectionProvider)
    {
      connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

      _connectionProvider = connectionProvider;
    }

    #endregion

    #region Properties

    /// <summary>
    /// Reports calendar as the demand kind this IDemandUpdater handles.
    /// </summary>
    public DemandType DemandType => DemandType.Calendar;

    #endregion

    #region Methods

    /// <summary>
    ///     Saves the changed calendar demand.
    /// </summary>
    /// <param name="executionContext">The execution context.</param>
    /// <returns>The calendar entries that were updated or deleted.</returns>
    public IEnumerable<DemandChange> Save(IExecutionContext executionContext)
    {
      executionContext.ArgumentIsNotNull(nameof(executionContext));

      // An empty Guid is rejected because this id is bound to @ResourceId, which the batch writes
      // as CreatedBy and UpdatedBy on every inserted or updated availability row, and it is also
      // passed to ParseQueryForTempDb.
      if (executionContext.ResourceId == default(Guid))
      {
        throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
      }

      // Kept in a field rather than passed as an argument, so SaveCalendar reads this same
      // context; each Save call replaces the previous one.
      _executionContext = executionContext;

      return  SaveCalendar();
    }
    #endregion

    #region Private Methods

    /// <summary>
    /// Runs the batch and turns each row of its last result set into a DemandChange. IsDeleted true
    /// marks an item updated with zero planned hours whose availability row was removed, and it
    /// becomes Deleted; any other row becomes Updated.
    /// </summary>
    private IEnumerable<DemandChange> SaveCalendar()
    {
      // The batch text goes through ParseQueryForTempDb with the resource id and the workbench
      // entity, and the resource id is also sent as @ResourceId. The first ToList reads every row
      // while the connection is open inside the using block, so the Select then works on the list.
      // Inserted rows copy the other columns from the source availability row. When a run's effort
      // equals ConversionToDay it becomes a full day with no times; otherwise EndTime is StartTime
      // plus the effort in hours, so 09:00 plus 2.5 gives 11:30.
      using (var connection = _connectionProvider.GetConnection())
        return connection.Query
          (SaveCalendarQuery.ParseQueryForTempDb(_executionContext.ResourceId, AlbezoEntity.ResourceSchedulingWorkbench, true),	param: new { ResourceId = _executionContext.ResourceId }).ToList()
                  .Select(x => new DemandChange((bool)x.IsDeleted ? ChangeType.Deleted : ChangeType.Updated, (Guid)x.EntityId)).ToList();
    }
    #endregion
  }
}
