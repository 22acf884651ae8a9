/*
 * Applies projected resource demand changes staged in the [~ResourceDemandItems] temp table to the
 * ProjectedResources tables and to their qualification, history, request and daily distribution
 * rows. Save rebuilds an ordered list of T-SQL fragments, joins them into one batch and runs it in
 * a single Dapper call, so the variables declared by the first fragment stay in scope for all
 * later ones. Inserts copy fields and qualifications from the source projected resource named by
 * OriginalItem_Name_Id. The ids from the batch's final SELECT are returned as update changes.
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
    public class ProjectedResourceUpdater : IDemandUpdater
    {
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Statements of the current Save call; cleared before each Save builds its batch.
        /// </summary>
        private readonly IList<string> _sqlStatements = new List<string>();

        public ProjectedResourceUpdater(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull("connectionProvider");
            _connectionProvider = connectionProvider;
        }


        /// <summary>
        /// Identifies the demand type this updater handles; the factory maps
        /// DemandType.ProjectedResource to this class.
        /// </summary>
        public DemandType DemandType
        {
            get { return DemandType.ProjectedResource; }
        }

        public IEnumerable<DemandChange> Save(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");

            // ResourceId must be set because it is bound as @ResourceId and written into the
            // CreatedBy and UpdatedBy columns.
            if (executionContext.ResourceId == default(Guid))
            {
                throw new ArgumentOutOfRangeException("ResourceId");
            }

            // Clearing first keeps statements from an earlier Save on this instance out of the new
            // batch; the Add calls below then fix the execution order.
            _sqlStatements.Clear();
            // Must come first, because it declares the T-SQL variables (@ProjectedResourceType,
            // the action codes, @Now, @PNDUnit) that every later fragment refers to.
            PrepareGeneralQuery();
            InsertProjectedResource();
            InsertQualifications();
            UpdateProjectedResource();
            DeleteProjectedResource();
            UpdateDailyDistribution();

            LockNewProjectedResource();
            UpdateEmailNotificationChanges();

            // Must stay the only fragment that returns rows, since Query<Guid> maps the first
            // result set of the batch to the returned ids.
            SelectAffectedIds();

            using (var connection = _connectionProvider.GetConnection())
            {
                // ToList reads all ids while the connection is still open. The Select afterwards
                // projects over that list lazily, so each enumeration of the result creates new
                // DemandChange objects.
                return
                    connection.Query<Guid>(
                        string.Join(Environment.NewLine, _sqlStatements).ParseQueryForTempDb(executionContext.ResourceId,AlbezoEntity.ProjectedResource,true),
                        new { ResourceId = executionContext.ResourceId }).
                        ToList().Select(x => new DemandChange { ChangeType = ChangeType.Update, EntityId = x });
            }
        }

        /// <summary>
        /// Removes items flagged with SystemAction delete and UserAction update. History and
        /// request rows are reached through ProjectedResources.RequestId, so those two deletes must
        /// run before the ProjectedResources rows go; after that, the join would find nothing.
        /// Category, skill and competency rows match EntityID directly and do not depend on that
        /// order.
        /// </summary>
        private void DeleteProjectedResource()
        {
            string sql =
                @"
DELETE ProjectedResourcesHistory
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResources pr WITH (NOLOCK) 
        ON d.Item_Name_Id = pr.ProjectedResourceId
    INNER JOIN ProjectedResourcesHistory prh WITH (NOLOCK)
        ON  pr.RequestId = prh.RequestId 
    WHERE
        d.EntityType = @ProjectedResourceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResourcesRequest
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResources pr WITH (NOLOCK) 
        ON d.Item_Name_Id = pr.ProjectedResourceId
    INNER JOIN ProjectedResourcesRequest prr WITH (NOLOCK)
        ON  pr.RequestId = prr.RequestId
    WHERE
        d.EntityType = @ProjectedResourceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResources
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResources pr WITH (NOLOCK)
        ON  d.Item_Name_Id = pr.ProjectedResourceId
    WHERE
        d.EntityType = @ProjectedResourceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResourceCategory
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResourceCategory prc WITH (NOLOCK)
        ON  d.Item_Name_Id = prc.EntityID
    WHERE
        d.EntityType = @ProjectedResourceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResourceSkill
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResourceSkill prs WITH (NOLOCK)
        ON  d.Item_Name_Id = prs.EntityID
    WHERE
        d.EntityType = @ProjectedResourceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResourceCompetency
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResourceCompetency prc WITH (NOLOCK)
        ON  d.Item_Name_Id = prc.EntityID
    WHERE
        d.EntityType = @ProjectedResourceType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
";
            _sqlStatements.Add(sql);
        }

        private void InsertProjectedResource()
        {
            string sql =
                @"
INSERT INTO ProjectedResources
(CustomerId,
 EngagementId,
 ProjectedResourceId,
 BillingRoleId,
 StartDate,
 FinishDate,
 ResourceId,
 CreatedOn,
 CreatedBy,
 EstimatedHours,
 Comments,
 IgnoreRoleInSearch,
 AllSkills,
 RequestId,
 FunctionId,
 ResPlanningUpdated,
 Capital,
 SoftBooked,
 BillingOfficeId,
 ConversionToDay,
 WorkingDays
)
       SELECT pr.CustomerId,
              pr.EngagementId,
              rdi.Item_Name_Id,
              pr.BillingRoleId,
              rdi.Item_PlannedStart,
              rdi.Item_PlannedFinish,
              rdi.Resource_Name_Id,
              @Now,
              @ResourceId,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN rdi.Item_PlannedHours
                  ELSE rdi.Item_PlannedHours * rdi.ConversionToDay
              END,
              pr.Comments,
              pr.IgnoreRoleInSearch,
              pr.AllSkills,
              NULL,
              CASE rdi.Item_Function_Id
                  WHEN '00000000-0000-0000-0000-000000000000'
                  THEN NULL
                  ELSE rdi.Item_Function_Id
              END,
              pr.ResPlanningUpdated,
              pr.Capital,
              rdi.Item_SoftBooked,
              pr.BillingOfficeId,
              rdi.ConversionToDay, --s/b pre-calculated
              rdi.Duration -- expressed in Working Days
       FROM [~ResourceDemandItems] rdi WITH (nolock)
            INNER JOIN ProjectedResources pr WITH (nolock) ON rdi.OriginalItem_Name_Id = pr.ProjectedResourceId
       WHERE rdi.OriginalItem_Name_Id IS NOT NULL
             AND rdi.UserAction = @UserActionInsert
             AND rdi.EntityType = @ProjectedResourceType;
";
            _sqlStatements.Add(sql);
        }

        private void InsertQualifications()
        {
            string sql = @"DECLARE @NewProjectedResources TABLE
(ProjectedResourceId       UNIQUEIDENTIFIER,
 SourceProjectedResourceId UNIQUEIDENTIFIER
);
INSERT INTO @NewProjectedResources
(ProjectedResourceId,
 SourceProjectedResourceId
)
       SELECT rdi.Item_Name_Id,
              rdi.OriginalItem_Name_Id
       FROM [~ResourceDemandItems] rdi WITH (nolock)
            INNER JOIN ProjectedResources pr WITH (nolock) ON rdi.OriginalItem_Name_Id = pr.ProjectedResourceId
       WHERE rdi.OriginalItem_Name_Id IS NOT NULL
             AND rdi.UserAction = @UserActionInsert
             AND rdi.EntityType = @ProjectedResourceType;
INSERT INTO ProjectedResourceCategory
(ProjectedResourceCategoryId,
 EntityId,
 CategoryCode,
 Mandatory,
 Deleted,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy
)
       SELECT NEWID(),
              prr.ProjectedResourceId,
              pc.CategoryCode,
              pc.Mandatory,
              pc.Deleted,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceCategory pc WITH (NOLOCK)
            INNER JOIN @NewProjectedResources prr ON pc.EntityId = prr.SourceProjectedResourceId
                                                     AND pc.Deleted = 0x0;
INSERT INTO ProjectedResourceSkill
(ProjectedResourceSkillId,
 EntityId,
 SkillCategoryCode,
 SkillCode,
 Mandatory,
 Deleted,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy
)
       SELECT NEWID(),
              prr.ProjectedResourceId,
              pr.SkillCategoryCode,
              pr.SkillCode,
              pr.Mandatory,
              pr.Deleted,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceSkill pr WITH (NOLOCK)
            INNER JOIN @NewProjectedResources prr ON pr.EntityId = prr.SourceProjectedResourceId
                                                     AND pr.Deleted = 0x0;
INSERT INTO ProjectedResourceCompetency
(ProjectedResourceCompetencyID,
 EntityID,
 SkillCategoryCode,
 SkillCode,
 CompetencyCode,
 Deleted,
 Mandatory,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy
)
       SELECT NEWID(),
              prr.ProjectedResourceId,
              pc.SkillCategoryCode,
              pc.SkillCode,
              pc.CompetencyCode,
              pc.Deleted,
              pc.Mandatory,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceCompetency pc WITH (NOLOCK)
            INNER JOIN @NewProjectedResources prr ON pc.EntityId = prr.SourceProjectedResourceId
                                                     AND pc.Deleted = 0x0;";
            _sqlStatements.Add(sql);
        }

        private void LockNewProjectedResource()
        {

        }

        private void PrepareGeneralQuery()
        {
            string sql = @"
DECLARE
@ProjectedResourceType  VARCHAR(3) = 'ENG',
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
            string sql =
                @"
SELECT rdi.Item_Name_Id
FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
WHERE rdi.UserAction = @UserActionUpdate
      AND rdi.EntityType = @ProjectedResourceType;
";
            _sqlStatements.Add(sql);
        }

        private void UpdateDailyDistribution()
        {
            string sql = @"
-- Projected resource records affected by changes
DECLARE @demandData TABLE
([Id]       BIGINT NOT NULL
                DEFAULT(0),
 [EntityId] [UNIQUEIDENTIFIER] NOT NULL
);
INSERT INTO @demandData(EntityId)
       SELECT rdi.Item_Name_Id
       FROM [~ResourceDemandItems] rdi WITH (nolock)
       WHERE rdi.UserAction IN(@UserActionInsert, @UserActionUpdate)
       AND rdi.SystemAction <> @SystemActionDelete 
       AND rdi.EntityType = @ProjectedResourceType;

-- Insert demand items 
INSERT INTO DemandProjectedResources(ProjectedResourceId)
       SELECT dd.EntityId
       FROM @demandData dd;
UPDATE @demandData
  SET
      Id = tt.MAXID
FROM @demandData rd
     CROSS APPLY
(
    SELECT MAX(Id) MAXID
    FROM DemandProjectedResources dpt WITH (NOLOCK)
    WHERE dpt.ProjectedResourceId = rd.EntityId
) tt;
INSERT INTO ProjectedResourcesDailyDistribution
(ID,
 DemandHours,
 DemandDate
)
       SELECT rd.ID,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN rddd.Effort
                  ELSE rddd.Effort * rdi.ConversionToDay
              END,
              rddd.DemandDate
       FROM @demandData rd
            INNER JOIN [~ResourceDemandItems] rdi WITH (nolock) ON rd.EntityId = rdi.Item_Name_Id
            INNER JOIN [~ResourceDemandDailyDistribution] rddd WITH (nolock) ON rdi.Item_Name_Id = rddd.EntityId;
";

            _sqlStatements.Add(sql);
        }

        private void UpdateEmailNotificationChanges()
        {

        }

        private void UpdateProjectedResource()
        {
            string sql =
                @"
UPDATE ProjectedResources
  SET
      StartDate = rdi.Item_PlannedStart,
      FinishDate = rdi.Item_PlannedFinish,
      EstimatedHours = CASE @PNDUnit
                           WHEN 'H'
                           THEN rdi.Item_PlannedHours
                           ELSE rdi.Item_PlannedHours * rdi.ConversionToDay
                       END,
      ConversionToDay = rdi.ConversionToDay,
      WorkingDays = rdi.Duration, -- expressed in Working Days
      SoftBooked = rdi.Item_SoftBooked,
      UpdatedBy = @ResourceId,
      UpdatedOn = @Now,
      WorkingDaysUpdatedOn = @Now
FROM ProjectedResources pr WITH (nolock)
     INNER JOIN [~ResourceDemandItems] rdi WITH (nolock) ON rdi.Item_Name_id = pr.ProjectedResourceId
WHERE rdi.UserAction IN(@UserActionUpdate)
AND rdi.SystemAction <> @SystemActionDelete 
AND rdi.EntityType = @ProjectedResourceType;
";
            _sqlStatements.Add(sql);
        }
    }
}
