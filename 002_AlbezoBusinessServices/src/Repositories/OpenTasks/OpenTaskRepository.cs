/*
 * Reads and replaces the workgroup and role restrictions of one task in a project. Both methods
 * pass their SQL batch through ParseQueryForTempDb with the caller's ResourceId and the project id
 * before sending it. GetAsync reads three result sets, in a fixed order, into an
 * OpenTaskRestrictionDTO. PreserveOpenTask joins three parts into one batch: a clearing script,
 * one generated INSERT per chosen workgroup and role, and a script that files the staged workgroup
 * ids into the workgroup and global workgroup tables.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Task;
using Dapper;

namespace Albezo.BusinessServices.Repositories.OpenTasks
{
    public class OpenTaskRepository : IOpenTaskRepository
    {
        /// <summary>
        /// After returning the task's IncludeChildWorkgroups, the batch gathers the task's global
        /// workgroups (type 30) and workgroups (type 31) as selected rows. It then adds,
        /// unselected, the global workgroup of each selected workgroup, and every workgroup of the
        /// same global workgroup whose OBS is an ancestor prefix; ids already present are skipped.
        /// Rows with a selected descendant get Expanded. For example, a selected workgroup with OBS
        /// 1.2.3 pulls in workgroup 1.2 from the same global workgroup, unselected, and 1.2 is
        /// marked Expanded because 1.2.3 LIKE '1.2.%'.
        /// </summary>
        private const string GetOpenTaskRestrictions = @"       
DECLARE @GlobalWorkGroupType INT= 30, @WorkGroupType INT= 31;

DECLARE @Workgroup TABLE
(Id            UNIQUEIDENTIFIER, 
 WorkgroupType INT, 
 OBS           VARCHAR(255), 
 Selected      BIT DEFAULT 0x1, 
 Expanded      BIT DEFAULT 0x0
);

SELECT IncludeChildWorkgroups
FROM [~Tasks]
WHERE TaskId = @taskId;



INSERT INTO @Workgroup
(Id, 
 WorkgroupType, 
 OBS
)
       SELECT tgw.GlobalWorkgroupId Id, 
              @GlobalWorkGroupType, --- is defined in enum AlbezoEntity.GlobalWorkgroup
              gw.OBS
       FROM [~OpenTaskGlobalWorkgroups] tgw WITH(NOLOCK)
            INNER JOIN GlobalWorkgroup gw WITH(NOLOCK) ON gw.GlobalWorkgroupId = tgw.GlobalWorkgroupId
                                                          AND gw.Deleted = 0x0
       WHERE TaskId = @taskId
       UNION ALL
       SELECT tw.WorkgroupId Id, 
              @WorkGroupType, --- is defined in enum AlbezoEntity.Workgroup
              w.OBS
       FROM [~OpenTaskWorkgroups] tw WITH(NOLOCK)
            INNER JOIN Workgroup w WITH(NOLOCK) ON w.WorkgroupId = tw.WorkgroupId
                                                   AND w.Deleted = 0x0
       WHERE TaskId = @taskId;

INSERT INTO @Workgroup
(Id, 
 WorkgroupType, 
 OBS, 
 Selected
)
       SELECT DISTINCT 
              gw.GlobalWorkgroupId Id, 
              @GlobalWorkGroupType, --- is defined in enum AlbezoEntity.GlobalWorkgroup
              gw.OBS, 
              0x0
       FROM @Workgroup tw
            INNER JOIN Workgroup w WITH(NOLOCK) ON tw.Id = w.WorkgroupId
                                                   AND w.Deleted = 0x0
            INNER JOIN GlobalWorkgroup gw WITH(NOLOCK) ON gw.GlobalWorkgroupId = w.GlobalWorkgroupId
                                                          AND gw.Deleted = 0x0
                                                          AND NOT EXISTS
       (
           SELECT TOP 1 1
           FROM @Workgroup tw2
           WHERE tw2.Id = gw.GlobalWorkgroupId
       );

INSERT INTO @Workgroup
(Id, 
 WorkgroupType, 
 OBS, 
 Selected
)
       SELECT DISTINCT 
              pw.WorkgroupId Id, 
              @WorkGroupType, ---  is defined in enum AlbezoEntity.GlobalWorkgroup
              pw.OBS, 
              0x0
       FROM @Workgroup tw
            INNER JOIN Workgroup w WITH(NOLOCK) ON tw.Id = w.WorkgroupId
                                                   AND w.Deleted = 0x0
            INNER JOIN Workgroup pw WITH(NOLOCK) ON pw.GlobalWorkgroupId = w.GlobalWorkgroupId
                                                    AND pw.Deleted = 0x0
                                                    AND w.OBS LIKE pw.OBS + '.%'
                                                    AND NOT EXISTS
       (
           SELECT TOP 1 1
           FROM @Workgroup tw2
           WHERE tw2.Id = pw.WorkgroupId
       );

UPDATE @Workgroup
  SET 
      Expanded = 0x1
FROM @Workgroup w
WHERE EXISTS
(
    SELECT TOP 1 1
    FROM @Workgroup w2
    WHERE w2.Selected = 0x1
          AND w2.OBS LIKE w.OBS + '.%'
);

SELECT Id, 
       WorkgroupType, 
       OBS, 
       Selected, 
       Expanded
FROM @Workgroup
ORDER BY OBS;

SELECT RoleId Id
FROM [~OpenTaskRoles] WITH(NOLOCK)
WHERE TaskId = @taskId;";

        private const string UpdateOpenTaskRestrictions = @"       
DECLARE @OpenTaskWorkgroups TABLE
(TaskId      UNIQUEIDENTIFIER, 
 WorkgroupId UNIQUEIDENTIFIER
);
            DELETE [~OpenTaskGlobalWorkgroups]
WHERE TaskId = @taskId;

DELETE [~OpenTaskWorkgroups]
WHERE TaskId = @taskId;

DELETE [~OpenTaskRoles]
WHERE TaskId = @taskId;

UPDATE [~Tasks]
  SET 
      UserAction = CASE
                       WHEN UserAction = ''
                       THEN 'U'
                       ELSE UserAction
                   END, 
      IncludeChildWorkgroups = @IncludeChildWorkgroups
WHERE TaskId = @taskId;
            ";

        /// <summary>
        /// Each staged id is matched against both Workgroup and GlobalWorkgroup, so it lands in
        /// whichever table holds it undeleted, and it is dropped if neither does. With no staged
        /// ids, IncludeChildWorkgroups is reset to 0 even if the caller asked for 1.
        /// </summary>
        private const string UpdateOpenTaskWorkgoup = @"
                   INSERT INTO [~OpenTaskWorkgroups]
(TaskId, 
 WorkgroupId
)
       SELECT ow.TaskId, 
              w.WorkgroupId
       FROM @OpenTaskWorkgroups ow
            INNER JOIN Workgroup w WITH(NOLOCK) ON ow.WorkgroupId = w.WorkgroupId
                                                   AND w.Deleted = 0x0;
INSERT INTO [~OpenTaskGlobalWorkgroups]
(TaskId, 
 GlobalWorkgroupId
)
       SELECT ow.TaskId, 
              g.GlobalWorkgroupId
       FROM @OpenTaskWorkgroups ow
            INNER JOIN GlobalWorkgroup g WITH(NOLOCK) ON ow.WorkgroupId = g.GlobalWorkgroupId
                                                         AND g.Deleted = 0x0;

IF NOT EXISTS
(
    SELECT TOP 1 1
    FROM @OpenTaskWorkgroups
)
BEGIN
    UPDATE [~Tasks]
      SET 
          IncludeChildWorkgroups = 0x0
    WHERE Taskid = @taskId;
END;";

        private readonly IConnectionProvider _connectionProvider;

        public OpenTaskRepository(IConnectionProvider connectionProvider)
        {
            // Fails at construction, so a missing provider cannot surface later as a null
            // reference during a query.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public async Task<OpenTaskRestrictionDTO> GetAsync(IExecutionContext executionContext, Guid projectId, Guid taskId)
        {
            if (executionContext is null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            OpenTaskRestrictionDTO openTaskRestriction = new OpenTaskRestrictionDTO();

            // Suppress keeps this read out of any ambient transaction, and async flow lets the
            // scope carry across the awaits that follow.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (IDbConnection connection = this._connectionProvider.GetConnection())
            using (SqlMapper.GridReader multipleResults = await connection.QueryMultipleAsync(GetOpenTaskRestrictions.ParseQueryForTempDb(executionContext.ResourceId, projectId, true), new { taskId, openTaskRestriction.IncludeChildWorkgroups}).ConfigureAwait(false))
            {
                // The Read calls must follow the batch's SELECT order: flag, workgroups, roles. A
                // task with no row yields no flag row, so FirstOrDefault returns false.
                openTaskRestriction.IncludeChildWorkgroups = multipleResults.Read<bool>(buffered: true).FirstOrDefault();
                openTaskRestriction.Workgroups = multipleResults.Read<Workgroup.WorkgroupDTO>().ToList();
                openTaskRestriction.Roles = multipleResults.Read<Guid>(buffered: true).ToList();
            }

            return openTaskRestriction;
        }

        public async System.Threading.Tasks.Task PreserveOpenTask(IExecutionContext executionContext, Guid projectId, Guid taskId, OpenTaskRestrictionModel openTask)
        {
            if (executionContext is null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            if (openTask is null)
            {
                throw new ArgumentNullException(nameof(openTask));
            }

            using (IDbConnection connection = this._connectionProvider.GetConnection())
            {
                // taskId and IncludeChildWorkgroups are bound once and shared by every statement
                // in the concatenated batch.
                DynamicParameters parameters = new DynamicParameters(new { taskId, openTask.IncludeChildWorkgroups });

                List<string> workgroupInserts = new List<string>();
                int workgroupIndex = 0;
                // Each workgroup gets its own numbered parameter and its own INSERT into the table
                // variable. For example, two workgroups give @workgroupId0 and @workgroupId1, with
                // one INSERT line each.
                foreach (var w in openTask.Workgroups)
                {
                    string parameterName = "workgroupId" + workgroupIndex++;
                    parameters.Add(parameterName, w.Workgroup.Id);
                    workgroupInserts.Add(string.Format(@"INSERT INTO @OpenTaskWorkgroups (TaskId, WorkgroupId)  VALUES (@taskId,@{0})", parameterName));
                }

                List<string> roleInserts = new List<string>();
                int roleIndex = 0;
                // Roles are numbered the same way but go straight into [~OpenTaskRoles], with no
                // check against another table.
                foreach (var r in openTask.Roles)
                {
                    string parameterName = "roleId" + roleIndex++;
                    parameters.Add(parameterName, r);
                    roleInserts.Add(string.Format(@"INSERT INTO [~OpenTaskRoles] (TaskId, RoleId)  VALUES (@taskId,@{0})", parameterName));
                }

                // The parts run in order: declaration and deletes first, then the staging and role
                // inserts, then UpdateOpenTaskWorkgoup. That last part reads the staged ids, so it
                // needs @OpenTaskWorkgroups declared earlier in the same batch.
                string query = string.Format("{0} {1} {2} {3}", UpdateOpenTaskRestrictions,
                               string.Join(Environment.NewLine, workgroupInserts),
                               string.Join(Environment.NewLine, roleInserts),
                               string.Join(Environment.NewLine, new[] { UpdateOpenTaskWorkgoup }));

                // The whole script runs as one command, so the table variable exists only for this
                // execution.
                await connection.ExecuteAsync(query.ParseQueryForTempDb(executionContext.ResourceId, projectId, true), parameters);
            }
        }
    }
}
