/*
 * Finds calendar resource-demand items whose effort breaks a day limit and returns each one as a
 * ResourceDemandModel carrying an error code and failure type. Get checks the resource id, runs
 * the ValidateCalendars batch on a connection from the shared IConnectionProvider, and maps each
 * failure row into a model. The SQL batch fills two table variables, one for calendar items and
 * one for per-day demand, then records any failures in a third before it returns them.
 */
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Implementation of the <see cref="Albezo.WebApi.Interfaces.ResourceScheduling.ICalendarValidatorRepository"/>.
    /// </summary>
	public class CalendarValidatorRepository : ICalendarValidatorRepository
	{
        /// <summary>
        /// Supplies the transaction scope and the connection that each call to Get uses; it is set
        /// once in the constructor.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Constructs a new <see cref="CalendarValidatorRepository"/>.
        /// </summary>
        /// <param name="connectionProvider">The <see cref="IConnectionProvider"/>.</param>
        public CalendarValidatorRepository(IConnectionProvider connectionProvider)
        {
            // The argument is checked with ArgumentIsNotNull before it is stored.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Validates calendar demands and retrieves the failures.
        /// </summary>
        public IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext)
        {
            // The context is checked before its ResourceId is read.
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // An empty Guid is rejected because the id is passed to ParseQueryForTempDb to prepare
            // the SQL.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }

            // Asks the provider for a scope with Suppress options, so the read runs outside any
            // ambient transaction that the caller holds.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = _connectionProvider.GetConnection())
            {
                // The nested Attributes initializer adds two entries to the dictionary the model
                // already holds; it does not assign a new one. Select is deferred, so ToList runs
                // the mapping while the connection is still open.
                return connection.Query(ValidateCalendars.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ResourceDemand)).Select(x => new ResourceDemandModel
                                                                                                                                                                   {
                                                                                                                                                                       Id = x.Id,
                                                                                                                                                                       EntityId = x.EntityId,
                                                                                                                                                                       Attributes =
                                                                                                                                                                                    {
                                                                                                                                                                                        { "ErrorCode", (int)x.ErrorCode },
                                                                                                                                                                                        { "FailureType", (int)x.FailureType }
                                                                                                                                                                                    }
                                                                                                                                                                   })
                             .ToList();
            }
        }

        #region Queries

        private const string ValidateCalendars = @"DECLARE @PNDUnit CHAR(1)= 'H', @PNDUnitDays CHAR(1)= 'D', @CalendarType VARCHAR(3)= 'CAL', @UserActionInsert VARCHAR(1)= 'I', @UserActionUpdate VARCHAR(1)= 'U', @EarliestStart DATETIME= CONVERT(DATETIME, '01/01/1900 00:00:00 AM', 101), @EndTimeNextDay INT= 21, @Failure TINYINT= 0;
DECLARE @Calendar TABLE
(ID              INT,
 EntityId        UNIQUEIDENTIFIER,
 ConversionToDay NUMERIC(5, 3),
 StartTime       DATETIME
);
DECLARE @CalendarDemand TABLE
(ID         INT,
 EntityId   UNIQUEIDENTIFIER,
 DemandDate DATE,
 Effort     NUMERIC(12, 5) DEFAULT 0
);
DECLARE @Failures TABLE
(ID          INT IDENTITY,
 RSWID       INT DEFAULT 0,
 FailureType TINYINT,
 ErrorCode   INT,
 Name        NVARCHAR(255) DEFAULT '',
 EntityId    UNIQUEIDENTIFIER DEFAULT '00000000-0000-0000-0000-000000000000',
 EntityType  VARCHAR(3)
);
SELECT @PNDUnit = PNDUnit
FROM [~RSWSettings] WITH (NOLOCK);
INSERT INTO @Calendar
(ID,
 EntityId,
 ConversionToDay,
 StartTime
)
       SELECT i.ID,
              i.Item_Name_Id,
              i.ConversionToDay,
              ISNULL(ra.StartTime, ISNULL(re.StartWorkDay, @EarliestStart))
       FROM [~ResourceDemandItems] i WITH (NOLOCK)
            INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON((i.UserAction = @UserActionInsert
                                                                 AND ra.AvailabilityId = i.OriginalItem_Name_Id)
                                                                OR (i.UserAction = @UserActionUpdate
                                                                    AND ra.AvailabilityId = i.Item_Name_Id))
            LEFT OUTER JOIN ResourceExtension re WITH (NOLOCK) ON i.Resource_Name_Id = re.ResourceId
       WHERE i.EntityType = @CalendarType
             AND i.Item_PlannedHours <> 0;
INSERT INTO @CalendarDemand
(ID,
 EntityId,
 DemandDate,
 Effort
)
       SELECT i.ID,
              i.Item_Name_Id,
              dd.DemandDate,
              CASE
                  WHEN @PNDUnit = @PNDUnitDays
                  THEN dd.Effort * i.ConversionToDay
                  ELSE dd.Effort
              END
       FROM [~ResourceDemandItems] i WITH (NOLOCK)
            INNER JOIN [~ResourceDemandDailyDistribution] dd WITH (NOLOCK) ON i.Item_Name_Id = dd.EntityId
                                                                              AND dd.Effort <> 0
       WHERE i.EntityType = @CalendarType
             AND i.UserAction IN(@UserActionInsert, @UserActionUpdate)
            AND i.Item_PlannedHours <> 0;
INSERT INTO @Failures
(RSWID,
 FailureType,
 ErrorCode,
 EntityId,
 EntityType
)
       SELECT c.ID,
              @Failure,
              @EndTimeNextDay,
              c.EntityId,
              @CalendarType
       FROM @CalendarDemand c
       WHERE c.Effort >= 24
       UNION
       SELECT c.ID,
              @Failure,
              @EndTimeNextDay,
              c.EntityId,
              @CalendarType
       FROM @Calendar c
       WHERE EXISTS
       (
           SELECT TOP 1 1
           FROM @CalendarDemand cd
           WHERE c.ID = cd.ID
                 AND cd.Effort <> c.ConversionToDay
                 AND dbo.F_DROPTIME(c.StartTime) <> dbo.F_DROPTIME(DATEADD(ss, cd.Effort * 3600, c.StartTime))
       );
SELECT DISTINCT
       RSWID Id,
       EntityId,
       FailureType,
       ErrorCode,
       Name
FROM @Failures;";

        #endregion
    }
}
