using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.WebEntities.LateTasks;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.LateTasks
{
    /// <summary>
	/// Provides methods that are used to perform data access on late task data.
	/// </summary>
	public class LateTasksRepository : ILateTasksRepository
    {
        #region Methods
        #region Public

        /// <summary> 
        /// Returns all late tasks for a given resource.
        /// </summary>
        /// <param name="resourceId">The resourceId owner of the late tasks collection.</param>
        /// <returns>list of user late tasks objects.</returns>
        public IEnumerable<LateTasksDTO> Get(Guid resourceId)
        {
            // A new connection is opened per call and disposed here, so no state is kept between
            // calls.
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // The query names the parameter @ResourceId; the match with this property name
                // relies on SQL Server's default case-insensitive parameter names.
                var parameter = new { resourceId = resourceId };
                // ToList materialises the rows before the connection is disposed; returning the
                // lazy sequence would read from a closed connection. A task is late when its
                // forecast finish is before now and hours remain, and the result is ordered by
                // forecast finish, then customer, engagement, project and task name.
                return connection.Query<LateTasksDTO>(RetrievalQuery, parameter).ToList();
            }
        }
        #endregion
        #region Private or Protected

        /// <summary>
        /// This Query is the retrieval query for getting a late tasks of user.
        /// </summary>
        private const string RetrievalQuery = @"
		SELECT
		ta.ActualDays,
        ta.ActualFinish,
        ta.ActualHours,
        ta.ActualStart,
        ta.PercentComplete,
        ta.PlannedDays,
        ta.PlannedFinish,
        ta.PlannedHours,
        ta.PlannedStart,
        p.FirstStatus,
        ta.ForecastFinish,
        ta.ForecastStart,
        ta.RemainingDays,
        ta.RemainingHours,
        ta.StatusDate,
        ta.Statused,
        p.StatusFrequency,
        ta.TaskId,
        t.Name 'TaskName',
        ta.CustomerId,
        c.FullName 'CustomerName',
        ta.EngagementId,
        e.FullName 'EngagementName',
        ta.ProjectId,
        p.FullName 'ProjectName'
		FROM 
		TaskAssignment ta  WITH (NOLOCK) 
		INNER JOIN Tasks t  WITH (NOLOCK) on ta.TaskId = t.TaskId 
		AND t.deleted = 0x0 AND t.Locked = 0x0
		INNER JOIN Project p  WITH (NOLOCK) on ta.ProjectId = p.ProjectId 
		AND p.ProjectStatus = 'A' AND p.ProjectType = 'SR' AND p.deleted = 0x0
		INNER JOIN Customer c WITH (NOLOCK) on ta.CustomerId = c.CustomerId
		INNER JOIN Engagement e WITH (NOLOCK) on ta.EngagementId = e.EngagementId 
		WHERE 
		ta.Deleted = 0x0 and
		ta.ResourceId = @ResourceId and
		ta.Locked = 0x0 and 		
		(ta.taskstatus is null or ta.taskstatus = 'A') and
		ta.forecastfinish < GETDATE() and ta.remaininghours > 0 and
		ta.statusnotrequired = 0x0
		ORDER BY ta.ForecastFinish, CustomerName, EngagementName, ProjectName, t.Name 
";
        #endregion
        #endregion
    }
}
