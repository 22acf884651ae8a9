/*
 * Applies request demand changes staged in [~ResourceDemandItems] to RequestDemand, its source
 * links and its daily distribution. Save follows the same pattern as the projected resource
 * updater: it rebuilds an ordered list of T-SQL fragments, runs them as one batch so the variables
 * declared first stay in scope, and turns the ids from the final SELECT into update changes.
 * Unlike that updater, inserts take most values from the staged item itself and borrow only a few
 * flags from an optional original row.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public class RequestDemandUpdater : IDemandUpdater
    {
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Statements of the current Save call; cleared before each Save builds its batch.
        /// </summary>
        private readonly IList<string> _sqlStatements = new List<string>();

        public RequestDemandUpdater(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull("connectionProvider");
            _connectionProvider = connectionProvider;
        }

        public DemandType DemandType
        {
            get { return DemandType.RequestDemand; }
        }

        public IEnumerable<DemandChange> Save(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // ResourceId must be set because it is bound as @ResourceId and stamped into CreatedBy
            // and UpdatedBy.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }

            // Resets the statement list so a second Save on this instance does not rerun the
            // previous batch. The calls that follow define the execution order, and
            // PrepareGeneralQuery comes first because it declares the shared variables.
            _sqlStatements.Clear();
            PrepareGeneralQuery();
            InsertRequestDemand();
            UpdateRequestDemand();
            DeleteRequestDemand();
            UpdateDailyDistribution();

            LockNewRequestDemand();
            UpdateEmailNotificationChanges();

            // This is the only row-returning fragment. Query<Guid> maps the batch's first result
            // set, so a SELECT added earlier would change what is returned.
            SelectAffectedIds();

            using (var connection = _connectionProvider.GetConnection())
            {
                // ToList reads all ids before the connection is disposed; the lazy Select then
                // builds a new DemandChange per id on each enumeration.
                return
                    connection.Query<Guid>(
                        string.Join(Environment.NewLine,
                            _sqlStatements).ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.ProjectedResource, true), new { ResourceId = executionContext.ResourceId })
                        .ToList().Select(x => new DemandChange { ChangeType = ChangeType.Update, EntityId = x });
            }
        }

        /// <summary>
        /// Deletes request demand and source link rows for items flagged SystemAction delete with
        /// UserAction update. Both deletes match RequestDemandId from the staged item directly, so
        /// their relative order does not matter.
        /// </summary>
        private void DeleteRequestDemand()
        {
            const string sqlDelRequestDemand = @"
DELETE RequestDemand
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN RequestDemand rd WITH (NOLOCK)
        ON  d.Item_Name_Id = rd.RequestDemandId
    WHERE
        d.EntityType = @RequestDemandType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE IP_RequestDemandSourceLink
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN IP_RequestDemandSourceLink sl WITH (NOLOCK)
        ON  d.Item_Name_Id = sl.RequestDemandId
    WHERE
        d.EntityType = @RequestDemandType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
";
            _sqlStatements.Add(sqlDelRequestDemand);
        }

        private void InsertRequestDemand()
        {
            const string sqlInsRequestDemand = @"
INSERT INTO RequestDemand
(RequestDemandId,
 RequestId,
 ResourceId,
 WorkgroupId,
 FunctionId,
 StartDate,
 EndDate,
 Effort,
 CreatedOn,
 CreatedBy,
 ResPlanningUpdated,
 Softbooked,
 UpdateAvailability,
 ShowOnTimesheet,
 ConversionToDay,
 WorkingDays
)
       SELECT rdi.Item_Name_Id, -- RequestDemandId
              rdi.Entity_Name_Id, -- RequestId
              rdi.Resource_Name_Id, -- ResourceId
              rdi.Resource_Workgroup_Id, -- WorkgroupId
              rdi.Item_Function_Id, -- FunctionId
              rdi.Item_PlannedStart, -- StartDate
              rdi.Item_PlannedFinish, -- EndDate
              CASE @PNDUnit
                  WHEN 'H'
                  THEN rdi.Item_PlannedHours
                  ELSE rdi.Item_PlannedHours * rdi.ConversionToDay
              END, -- Effort (needs to be converted to hours)
              @Now, -- CreatedOn
              @ResourceId, -- CreatedBy
              ord.ResPlanningUpdated, -- ResPlanningUpdated
              rdi.Item_SoftBooked, -- Softbooked
              ord.UpdateAvailability, -- UpdateAvailability
              ord.ShowOnTimesheet, -- ShowOnTimesheet
              rdi.ConversionToDay, -- ConversionToDay (pre-calculated)
              rdi.Duration -- WorkingDays (pre-calculated)
       FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
            LEFT JOIN [dbo].[RequestDemand] ord WITH (NOLOCK) ON rdi.OriginalItem_Name_Id = ord.RequestDemandId
       WHERE rdi.UserAction = @UserActionInsert
             AND rdi.SystemAction <> @SystemActionDelete
             AND rdi.EntityType = @RequestDemandType;
";

            _sqlStatements.Add(sqlInsRequestDemand);
        }

        private void LockNewRequestDemand()
        {

        }

        private void PrepareGeneralQuery()
        {
            // Declares the constants and @Now once for the whole batch, so every row written in
            // one Save shares the same timestamp; @PNDUnit falls back to 'H' when [~RSWSettings]
            // has no row.
            string sql = @"
DECLARE
@RequestDemandType      VARCHAR(3) = 'REQ',
@UserActionInsert       VARCHAR(1) = 'I',
@UserActionUpdate       VARCHAR(1) = 'U',
@SystemActionDelete     VARCHAR(1) = 'D',
@Now                    DATETIME = GETDATE(),
@PNDUnit                CHAR(1) = 'H';
SELECT @PNDUnit = PNDUnit
FROM [~RSWSettings] WITH (NOLOCK);
";
            _sqlStatements.Add(sql);
        }

        private void SelectAffectedIds()
        {
            // Returns only items marked @UserActionUpdate, including those also flagged for system
            // delete; inserted request demands are not reported.
            string sql =
                @"
SELECT rdi.Item_Name_Id
FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
WHERE rdi.UserAction = @UserActionUpdate
      AND rdi.EntityType = @RequestDemandType;
";
            _sqlStatements.Add(sql);
        }

        /// <summary>
        /// Adds a DemandRequestItems row for each inserted or updated item, then takes MAX(Id) per
        /// RequestDemandId, so the newest row keys that item's copied daily effort rows in
        /// RequestDemandDailyDistribution. An item with five daily rows yields five distribution
        /// rows under one Id.
        /// </summary>
        private void UpdateDailyDistribution()
        {
            string sql = @"
-- Request demand records affected by changes
DECLARE @demandData TABLE
([Id]       BIGINT NOT NULL
                DEFAULT(0),
 [EntityId] [UNIQUEIDENTIFIER] NOT NULL
);
INSERT INTO @demandData(EntityId)
       SELECT rdi.Item_Name_Id
       FROM [~ResourceDemandItems] rdi WITH (nolock)
       WHERE rdi.UserAction IN (@UserActionInsert, @UserActionUpdate)
       AND rdi.SystemAction <> @SystemActionDelete
       AND rdi.EntityType = @RequestDemandType;

-- Insert demand items 
INSERT INTO DemandRequestItems(RequestDemandId)
       SELECT dd.EntityId
       FROM @demandData dd;
UPDATE @demandData
  SET
      Id = tt.MAXID
FROM @demandData rd
     CROSS APPLY
(
    SELECT MAX(Id) MAXID
    FROM DemandRequestItems dpt WITH (NOLOCK)
    WHERE dpt.RequestDemandId = rd.EntityId
) tt;
INSERT INTO RequestDemandDailyDistribution
(ID,
 DemandHours,
 DemandDate
)
       SELECT dd.ID,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN rddd.Effort
                  ELSE rddd.Effort * rdi.ConversionToDay
              END,
              rddd.DemandDate
       FROM @demandData dd
            INNER JOIN [~ResourceDemandItems] rdi WITH (nolock) ON dd.EntityId = rdi.Item_Name_Id
            INNER JOIN [~ResourceDemandDailyDistribution] rddd WITH (nolock) ON rdi.Item_Name_Id = rddd.EntityId;
";
            _sqlStatements.Add(sql);
        }

        private void UpdateEmailNotificationChanges()
        {

        }

        /// <summary>
        /// Overwrites dates, effort, conversion factor, working days and soft booking on existing
        /// RequestDemand rows for updated items not flagged for delete; the inner join leaves out
        /// items with no matching RequestDemandId.
        /// </summary>
        private void UpdateRequestDemand()
        {
            string sqlUpdReqDemand = @"
UPDATE [dbo].[RequestDemand]
  SET
      StartDate = rdi.Item_PlannedStart, -- StartDate
      EndDate = rdi.Item_PlannedFinish, -- EndDate
      Effort = CASE @PNDUnit
                   WHEN 'H'
                   THEN rdi.Item_PlannedHours
                   ELSE rdi.Item_PlannedHours * rdi.ConversionToDay
               END, -- Effort (needs to be converted to hours)
      ConversionToDay = rdi.ConversionToDay, -- ConversionToDay (pre-calculated)
      WorkingDays = rdi.Duration, -- WorkingDays (pre-calculated)
      SoftBooked = rdi.Item_SoftBooked,
      UpdatedOn = @Now,
      UpdatedBy = @ResourceId,
      WorkingDaysUpdatedOn = @Now
FROM [dbo].[RequestDemand] rd WITH (NOLOCK)
     INNER JOIN [~ResourceDemandItems] rdi WITH (NOLOCK) ON rd.RequestDemandId = rdi.Item_Name_Id
WHERE rdi.UserAction = @UserActionUpdate
      AND rdi.SystemAction <> @SystemActionDelete
      AND rdi.EntityType = @RequestDemandType;
";
            _sqlStatements.Add(sqlUpdReqDemand);
        }
    }
}
