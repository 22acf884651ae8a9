/*
 * Applies the staged project-team demand rows to the ProjectTeam tables in one T-SQL batch and
 * returns the ids of the teams it updated. Save clears the statement list and appends fixed SQL
 * blocks in a set order. It then joins them with newlines, passes the text through
 * ParseQueryForTempDb with the resource id and runs it through Dapper with @ResourceId as a
 * parameter. The first block declares the variables and the @ProjectTeamChanged table variable
 * that every later block reads. T-SQL variables live only within their batch, so that block must
 * come first and all blocks must run together. The only result set is the final SELECT, and each
 * row becomes a DemandChange of type Update.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

#endregion

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public class ProjectTeamUpdater : IDemandUpdater
	{
		#region Fields

		private const string GeneralSavingQuery = @"

DECLARE @ProjectTeamDemandType VARCHAR(3)= 'PRT', 
@UserActionInsert VARCHAR(1)= 'I', 
@UserActionUpdate VARCHAR(1)= 'U', 
@SystemActionDelete VARCHAR(1) = 'D',
@Now DATETIME= GETDATE(), 
@PNDUnit CHAR(1)= 'H';

DECLARE @ProjectTeamChanged TABLE
(ID            INT,
 ProjectTeamId UNIQUEIDENTIFIER,
 SourceProjectTeamId UNIQUEIDENTIFIER,
 Updated       BIT
);
 
SELECT @PNDUnit = PNDUnit
FROM [~RSWSettings] WITH (NOLOCK);
INSERT INTO @ProjectTeamChanged
(ProjectTeamId,
 SourceProjectTeamId,
 Updated
)
       SELECT rdi.Item_Name_Id, rdi.OriginalItem_Name_Id,
              CASE
                  WHEN rdi.UserAction = @UserActionInsert
                  THEN 0x0
                  ELSE 0x1
              END
       FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
       WHERE rdi.EntityType = @ProjectTeamDemandType
             AND rdi.SystemAction <> @SystemActionDelete
             AND (rdi.UserAction IN (@UserActionInsert, @UserActionUpdate)     
       OR rdi.SystemAction = @UserActionUpdate)
       UNION ALL
       SELECT ProjectTeamId, NULL,
              0x1
       FROM [~RSWDependencyProjectTeams] rdpt WITH (NOLOCK)
       WHERE rdpt.Changed = 0x1;
";

		/// <summary>
		/// Only Updated = 1 rows are returned, so newly inserted teams are not reported as changes.
		/// </summary>
		private const string GetDemandChangesQuery = @"SELECT ProjectTeamId
FROM @ProjectTeamChanged
WHERE Updated = 0x1;";

		/// <summary>
		/// For staged rows that have both the SystemAction delete and the UserAction update, the
		/// team's category, skill and competency rows are physically removed, while the team itself
		/// is only flagged Deleted.
		/// </summary>
		private const string DeleteProjectTeamQuery = @"
DELETE ProjectedResourceCategory
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResourceCategory prc WITH (NOLOCK)
        ON  d.Item_Name_Id = prc.EntityID
    WHERE
        d.EntityType = @ProjectTeamDemandType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResourceSkill
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResourceSkill prs WITH (NOLOCK)
        ON  d.Item_Name_Id = prs.EntityID
    WHERE
        d.EntityType = @ProjectTeamDemandType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
DELETE ProjectedResourceCompetency
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectedResourceCompetency prc WITH (NOLOCK)
        ON  d.Item_Name_Id = prc.EntityID
    WHERE
        d.EntityType = @ProjectTeamDemandType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;

UPDATE ProjectTeam
    SET Deleted = 0x01
    FROM [~ResourceDemandItems] d WITH (NOLOCK)
    INNER JOIN ProjectTeam pt WITH (NOLOCK)
        ON  d.Item_Name_Id = pt.ProjectTeamId
    WHERE
        d.EntityType = @ProjectTeamDemandType
        AND d.SystemAction = @SystemActionDelete
        AND d.UserAction = @UserActionUpdate;
";

		private const string InsertProjectTeamQuery = @"
INSERT INTO ProjectTeam
(ProjectTeamId,
 ProjectId,
 FunctionId,
 BillingOfficeId,
 BillingRoleId,
 StartDate,
 FinishDate,
 EstimatedHours,
 DemandHours,
 ResourceId,
 SoftBooked,
 CreatedOn,
 CreatedBy,
 UpdatedOn,
 UpdatedBy,
 UpdateAvailability,
 ConversionToDay,
 WorkingDays,
 Comments
)
       SELECT rdi.Item_Name_Id,
              rdi.Entity_Name_Id,
              pt.FunctionId,
              pt.BillingOfficeId,
              pt.BillingRoleId,
              rdi.Item_PlannedStart,
              rdi.Item_PlannedFinish,
              CASE
                  WHEN @PNDUnit = 'H'
                  THEN 1
                  ELSE rdi.ConversionToDay
              END*rdi.Item_EstimatedHours,
              CASE
                  WHEN @PNDUnit = 'H'
                  THEN 1
                  ELSE rdi.ConversionToDay
              END*rdi.Item_PlannedHours,
              rdi.Resource_Name_Id,
              rdi.Item_SoftBooked,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId,
              pt.UpdateAvailability,
              rdi.ConversionToDay,
              rdi.Duration,
              pt.Comments
       FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
            INNER JOIN ProjectTeam pt WITH (NOLOCK) ON rdi.OriginalItem_Name_Id = pt.ProjectTeamId AND pt.Deleted=0x0
       WHERE rdi.EntityType = @ProjectTeamDemandType
             AND rdi.UserAction = @UserActionInsert;";

		/// <summary>
		/// Copies only the non-deleted qualifications of the source team onto each newly inserted
		/// team, that is rows with Updated 0 and a source id, giving each copy a fresh NEWID key.
		/// </summary>
		private const string InsertQualificationsQuery = @"INSERT INTO ProjectedResourceCategory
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
              pt.ProjectTeamId,
              pc.CategoryCode,
              pc.Mandatory,
              pc.Deleted,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceCategory pc WITH (NOLOCK)
            INNER JOIN @ProjectTeamChanged pt ON pc.EntityId = pt.SourceProjectTeamId
                                                 AND pt.Updated = 0x0
                                                 AND pc.Deleted = 0x0
       WHERE pt.SourceProjectTeamId IS NOT NULL;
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
              pt.ProjectTeamId,
              pr.SkillCategoryCode,
              pr.SkillCode,
              pr.Mandatory,
              pr.Deleted,
              @Now,
              @ResourceId,
              @Now,
              @ResourceId
       FROM ProjectedResourceSkill pr WITH (NOLOCK)
            INNER JOIN @ProjectTeamChanged pt ON pr.EntityId = pt.SourceProjectTeamId
                                                 AND pt.Updated = 0x0
                                                 AND pr.Deleted = 0x0
       WHERE pt.SourceProjectTeamId IS NOT NULL;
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
              pt.ProjectTeamId,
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
            INNER JOIN @ProjectTeamChanged pt ON pc.EntityId = pt.SourceProjectTeamId
                                                 AND pt.Updated = 0x0
                                                 AND pc.Deleted = 0x0
       WHERE pt.SourceProjectTeamId IS NOT NULL;";

		private const string SaveProjectTeamDailyDistributionQuery = @"INSERT INTO DemandProjectTeams(ProjectTeamId)
       SELECT pt.ProjectTeamId
       FROM @ProjectTeamChanged pt;
UPDATE @ProjectTeamChanged
  SET
      ID = tt.MAXID
FROM @ProjectTeamChanged pt
     CROSS APPLY
(
    SELECT MAX(ID) MAXID
    FROM DemandProjectTeams dpt WITH (NOLOCK)
    WHERE dpt.ProjectTeamId = pt.ProjectTeamId
) tt;
INSERT INTO ProjectTeamsDailyDistribution
(ID,
 DemandHours,
 DemandDate
)
       SELECT ptd.Id,
              CASE
                  WHEN @PNDUnit = 'H'
                  THEN 1
                  ELSE pt.ConversionToDay
              END*rdd.Effort,
              rdd.DemandDate
       FROM @ProjectTeamChanged ptd
            INNER JOIN [~ResourceDemandDailyDistribution] rdd WITH (NOLOCK) ON ptd.ProjectTeamId = rdd.EntityId
            INNER JOIN ProjectTeam pt WITH (NOLOCK) ON ptd.ProjectTeamId = pt.ProjectTeamId AND pt.Deleted=0x0
       WHERE ptd.ID IS NOT NULL;";

		/// <summary>
		/// Dependency teams take their dates and hours from ~RSWDependencyProjectTeams but scale by
		/// the team's own stored ConversionToDay, because no staged demand row supplies one.
		/// </summary>
		private const string UpdateDependentProjectTeamQuery = @"UPDATE ProjectTeam
  SET
      StartDate = rdpt.StartDate,
      FinishDate = rdpt.FinishDate,
      EstimatedHours = CASE
                           WHEN @PNDUnit = 'H'
                           THEN 1
                           ELSE pt.ConversionToDay
                       END*rdpt.EstimatedHours,
      DemandHours = CASE
                        WHEN @PNDUnit = 'H'
                        THEN 1
                        ELSE pt.ConversionToDay
                    END*rdpt.DemandHours,
      UpdatedBy = @ResourceId,
      UpdatedOn = @Now
FROM ProjectTeam pt WITH (NOLOCK)
     INNER JOIN [~RSWDependencyProjectTeams] rdpt WITH (NOLOCK) ON rdpt.ProjectTeamId = pt.ProjectTeamId AND pt.Deleted=0x0
WHERE rdpt.Changed = 0x1;";

		private const string UpdateProjectTeamQuery = @"UPDATE ProjectTeam
  SET
      StartDate = rdi.Item_PlannedStart,
      FinishDate = rdi.Item_PlannedFinish,
      EstimatedHours = CASE
                           WHEN @PNDUnit = 'H'
                           THEN 1
                           ELSE rdi.ConversionToDay
                       END*rdi.Item_EstimatedHours,
      DemandHours = CASE
                        WHEN @PNDUnit = 'H'
                        THEN 1
                        ELSE rdi.ConversionToDay
                    END*rdi.Item_PlannedHours,
      WorkingDays = rdi.Duration,
      SoftBooked = rdi.Item_SoftBooked,
      UpdatedBy = @ResourceId,
      UpdatedOn = @Now,
      WorkingDaysUpdatedOn = @Now
FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
     INNER JOIN ProjectTeam pt WITH (NOLOCK) ON rdi.Item_Name_Id = pt.ProjectTeamId AND pt.Deleted=0x0
WHERE rdi.EntityType = @ProjectTeamDemandType
      AND rdi.SystemAction <> @SystemActionDelete
      AND (rdi.UserAction = @UserActionUpdate
           OR rdi.SystemAction = @UserActionUpdate);";

		private readonly IConnectionProvider _connectionProvider;
		/// <summary>
		/// Cleared at the start of each Save, so each call builds its own batch.
		/// </summary>
		private readonly IList<string> _sqlStatements = new List<string>();
		private IExecutionContext _executionContext;

		#endregion

		#region IDemandUpdater

		public DemandType DemandType => DemandType.ProjectTeam;

		public IEnumerable<DemandChange> Save(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            // Only ResourceId is checked, because it is the @ResourceId that stamps CreatedBy and
            // UpdatedBy in every insert and update.
            if (executionContext.ResourceId == default ) 
            {
                throw new ArgumentOutOfRangeException(nameof(executionContext.ResourceId));
            }

			// Without this clear, a second Save on the same instance would append a second copy of
			// every block to the batch.
			_sqlStatements.Clear();
			_executionContext = executionContext;
			// The order matters: the declarations come first, then inserts precede qualification
			// copying and the daily distribution that joins new teams, and the change query comes
			// last.
			PrepareGeneralQuery();
			InsertProjectTeam();
            InsertQualifications();
            UpdateProjectTeam();
            DeleteProjectTeam();
            UpdateDependentProjectTeam();
            SaveProjectTeamDailyDistribution();
			GetDemandChanges();

            // A new connection is opened per call and disposed when the using block ends.
            using (var conn = _connectionProvider.GetConnection())
            {
                // ToList runs the query before the connection is disposed; the Select then maps
                // the buffered ids lazily.
                return conn.Query<Guid>(string.Join(Environment.NewLine, _sqlStatements).ParseQueryForTempDb(_executionContext.ResourceId), new { _executionContext.ResourceId })
                .ToList()
                .Select(x => new DemandChange { ChangeType = ChangeType.Update, EntityId = x });
            }
        }

		#endregion

		#region Private Methods

		private void GetDemandChanges()
		{
			_sqlStatements.Add(GetDemandChangesQuery);
		}

		private void DeleteProjectTeam()
        {
            _sqlStatements.Add(DeleteProjectTeamQuery);
        }

		private void InsertProjectTeam()
		{
			_sqlStatements.Add(InsertProjectTeamQuery);
		}

		private void InsertQualifications()
		{
			_sqlStatements.Add(InsertQualificationsQuery);
		}

		private void PrepareGeneralQuery()
		{
			_sqlStatements.Add(GeneralSavingQuery);
		}

		private void SaveProjectTeamDailyDistribution()
		{
			_sqlStatements.Add(SaveProjectTeamDailyDistributionQuery);
		}

		private void UpdateDependentProjectTeam()
        {
            _sqlStatements.Add(UpdateDependentProjectTeamQuery);
        }

		private void UpdateProjectTeam()
		{
			_sqlStatements.Add(UpdateProjectTeamQuery);
		}

		/// <summary>
		/// The connection provider is required, and it is the only dependency.
		/// </summary>
		public ProjectTeamUpdater(IConnectionProvider connectionProvider)
		{
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			_connectionProvider = connectionProvider;
		}

		#endregion
	}
}
