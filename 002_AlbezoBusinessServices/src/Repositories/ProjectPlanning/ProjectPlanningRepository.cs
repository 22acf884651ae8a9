using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Data;
using System.Linq;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.ProjectPlanning
{
	/// <summary>
	/// Repository for Project Planning related database operations.
	/// </summary>
	public class ProjectPlanningRepository : IProjectPlanningRepository
	{
		private readonly IConnectionProvider _connectionProvider;

		#region SQL
		private const string SaveBaselineQuery = "SaveBaselines";
		/// <summary>
		/// NOLOCK reads can see uncommitted changes to tasks and projects.
		/// </summary>
		private const string TaskManagerQuery = @"Select dbo.F_CheckSumTaskAssignee(@ResourceId, T.TaskId, 0) as AccessLevel, P.SumMgrEditTask, P.AllowSumMgrSaveBaselines
                                                  From Tasks T with (NOLOCK)
                                                  Inner Join Project P With (NOLOCK) ON P.ProjectId = T.ProjectId
                                                  Where T.TaskId = @TaskId And T.Deleted = 0x0 And P.Deleted = 0x0;";
		private const string GetNumberDecimalPlacesQuery = @"
SELECT TOP 1 ISNULL(s.ProjectPlanningNumberDecimalPlaces, 3) AS ProjectPlanningNumberDecimalPlaces FROM ServerSettings s WITH (NOLOCK);";
		private const string SaveNumberDecimalPlacesQuery = @"
SET NOCOUNT ON;
UPDATE ServerSettings SET ProjectPlanningNumberDecimalPlaces = @ProjectPlanningNumberDecimalPlaces;
SET NOCOUNT OFF;";
		#endregion
		
		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="connectionProvider">Instance of IConnectionProvider.</param>
		public ProjectPlanningRepository(IConnectionProvider connectionProvider)
		{
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			_connectionProvider = connectionProvider;
		}

		/// <summary>
		/// Save baseline for task or project.
		/// </summary>
		/// <param name="entityType">Entity type of the resource.</param>
		/// <param name="entityId">Resource identifier.</param>
		/// <param name="createdBy">Entity identifier of the created by.</param>
		/// <param name="allowBaselineOnHigherTask">Allow baselines on higher level task.</param>
		public void SaveBaseline(AlbezoEntity entityType, Guid entityId, Guid createdBy, bool allowBaselineOnHigherTask)
		{
			entityType.ArgumentIsNotNull(nameof(entityType));
			entityId.ArgumentIsNotNull(nameof(entityId));
			createdBy.ArgumentIsNotNull(nameof(createdBy));
			allowBaselineOnHigherTask.ArgumentIsNotNull(nameof(allowBaselineOnHigherTask));

			using (var connection = _connectionProvider.GetConnection())
			{
				var parameters = new
				{
					ParentEntityType = entityType == AlbezoEntity.Project ? "PRJ" : "TSK",
					ParentEntityId = entityId.ToString(),
					CreatedBy = createdBy,
					AllowBaselineOnHigherTask = allowBaselineOnHigherTask
				};
				connection.Execute(SaveBaselineQuery, parameters, commandType: CommandType.StoredProcedure);
			};
		}


		/// <summary>
		/// Is task manager or not.
		/// </summary>
		/// <param name="taskId">Task identifier.</param>
		/// <param name="resourceId">Requested Resource identifier.</param>
		public bool IsTaskManager(Guid taskId, Guid resourceId)
		{
			taskId.ArgumentIsNotNull(nameof(taskId));
			resourceId.ArgumentIsNotNull(nameof(resourceId));

			using (var connection = _connectionProvider.GetConnection())
			{
				var parameters = new { ResourceId = resourceId, TaskId = taskId };
				// SingleOrDefault throws if the join yields more than one row, and gives null when
				// there is none.
				var hasALevelPermission = connection.Query(TaskManagerQuery, parameters).SingleOrDefault();
				if (hasALevelPermission != null)
				{
					// Only access levels 2 and 3 count, and the project must also allow summary
					// managers both to edit tasks and to save baselines. A row for a deleted task
					// or project is filtered out by the query and ends in false.
					return (hasALevelPermission.AccessLevel == 2 || hasALevelPermission.AccessLevel == 3) && hasALevelPermission.SumMgrEditTask && hasALevelPermission.AllowSumMgrSaveBaselines;
				}
				return false;
			}
		}


		/// <summary>
		/// Returns the number of decimal places to be displayed in Project Planning.
		/// </summary>
		/// <returns>Number of decimal places to be displayed in Project Planning</returns>
		public int GetNumberDecimalPlaces()
		{
			var defaultNumberDecimalPlaces = 3;
			// Suppressing the ambient transaction makes this read run on its own, without
			// enlisting in or waiting on a caller's open transaction.
			using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
			{
				using (var connection = _connectionProvider.GetConnection())
				{
					var serverSettings = connection.Query<dynamic>(GetNumberDecimalPlacesQuery)
						.Select(x => new
						{
							NumberDecimalPlaces = x.ProjectPlanningNumberDecimalPlaces
						})
						.ToList();
					// The query returns at most one row, and ISNULL already turns a null column
					// into 3, so the fallback here covers a missing row or a null coming back
					// through the dynamic value.
					var result = serverSettings.FirstOrDefault()?.NumberDecimalPlaces;

					return result ?? defaultNumberDecimalPlaces;
				}
			}
		}


		/// <summary>
		/// Updates the number of decimal places to be displayed in Project Planning.
		/// </summary>
		public void SaveNumberDecimalPlaces(int numberDecimalPlaces)
		{
			numberDecimalPlaces.ArgumentIsNotNull(nameof(numberDecimalPlaces));

			// Only 0 to 3 inclusive are accepted, and 3 matches the default the read falls back
			// to.
			if (numberDecimalPlaces < 0 || numberDecimalPlaces > 3)
			{
				throw new ArgumentOutOfRangeException(nameof(numberDecimalPlaces));
			}

			// The update runs outside any caller transaction, so it stays committed even if the
			// caller later rolls back.
			using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
			{
				using (var connection = _connectionProvider.GetConnection())
				{
					var parameters = new
					{
						ProjectPlanningNumberDecimalPlaces = numberDecimalPlaces
					};
					connection.Execute(SaveNumberDecimalPlacesQuery, parameters);
				}
			}
		}
	}
}
