namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria.QueryProvider
{
    /// <inheritdoc />
    public class TaskAssignmentQuery : IServiceSchedulerQuery
    {
        /// <summary>
        /// An assignment is kept only when its project is enabled for the scheduler, its project,
        /// task and assignment are not deleted, and its status maps to a histogram-included
        /// committed status. The EXISTS test keeps it only when its own latest-demand rows fall
        /// in the window. Distribution
        /// rows come only from each assignment's highest DemandItems ID. Editable is set when the
        /// user manages or co-manages the project, directly or through a workgroup, or co-manages
        /// its engagement's billing office.
        /// </summary>
        private const string InsertStatement = @"
INSERT INTO [~ServiceSchedulerTaskAssignments]
    (TaskAssignmentId, ResourceId, TaskId, TaskName, Committed)
SELECT  ta.TaskAssignmentId, 
        ta.ResourceId, 
        ta.TaskId, 
        t.Name, 
		sc.[Committed]
FROM [~ServiceSchedulerResources] r WITH (NOLOCK)
INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.ResourceId  = r.ResourceId
INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = ta.TaskId
INNER JOIN Project p WITH (NOLOCK) ON p.ProjectId = t.ProjectId
INNER JOIN ScenarioCommittedStatus sc WITH (NOLOCK) ON p.ProjectStatus = sc.StatusCode
        AND sc.Type = 'PRJ'
        AND sc.SoftBooked = ta.SoftBooked
        AND sc.HistogramIncluded = 0x01
WHERE	p.ServiceSchedulerEnabled = 0x01
        AND p.Deleted = 0x00
		AND ta.Deleted = 0x00
        AND t.Deleted = 0x00
		AND EXISTS( SELECT TOP 1 1 
					FROM TaskAssignment ta1 WITH (NOLOCK) 
					CROSS APPLY
						(
							SELECT MAX(ID) MAXID
							FROM DemandItems di WITH (NOLOCK)
							WHERE di.EntityId = ta1.TaskAssignmentId
						) tt
					INNER JOIN DailyTimeDistribution dtd WITH (NOLOCK) ON tt.MAXID = dtd.ID
					WHERE ta1.TaskAssignmentId = ta.TaskAssignmentId
						AND dtd.UTCStartTime BETWEEN @DemandStartDate AND @DemandEndDate);

INSERT INTO [~ServiceSchedulerTaskAssignmentsDistribution]
    (Id, TaskAssignmentId, DemandDate, StartTime, EndTime, Effort, TimeZone, Enforced, UserAction)
SELECT  NewId(),
        ta.TaskAssignmentId, 
        dtd.DemandDate, 
        dtd.UTCStartTime, 
        dtd.UTCEndTime, 
        dtd.DemandHours, 
        dtd.TimeZone, 
        dtd.Enforced, 
        ''
FROM [~ServiceSchedulerTaskAssignments] ta WITH (NOLOCK) 
CROSS APPLY
    (
        SELECT MAX(ID) MAXID
        FROM DemandItems di WITH (NOLOCK)
        WHERE di.EntityId = ta.TaskAssignmentId
    ) tt
INNER JOIN DailyTimeDistribution dtd WITH (NOLOCK) ON tt.MAXID = dtd.ID
    AND dtd.UTCStartTime BETWEEN @DemandStartDate AND @DemandEndDate;

UPDATE [~ServiceSchedulerTaskAssignments] 
	SET Editable = 0x1
FROM [~ServiceSchedulerTaskAssignments] t WITH (NOLOCK)
INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = t.TaskAssignmentId
WHERE EXISTS( SELECT TOP 1 1 
			  FROM ManageMember m WITH (NOLOCK)  
			  WHERE m.ProjectId = ta.ProjectId AND m.ResourceId = @UserId )
	OR EXISTS( SELECT TOP 1 1 
			   FROM ProjectComanageMember com WITH (NOLOCK) 
			   INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.WorkgroupId = com.WorkgroupId  
					AND com.ResourceId = @UserId  
					AND wm.ResourceId = @UserId  
					AND wm.Historical = 0x00 
					AND com.ProjectId = ta.ProjectId )
	OR EXISTS( SELECT TOP 1 1
			   FROM Engagement e WITH (NOLOCK)
			   INNER JOIN BOCoManageRes bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId 
			   INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = bo.ResourceId  
					AND wm.ResourceId = @UserId  
					AND wm.Historical = 0x00 
					AND e.EngagementId = ta.EngagementId )
	OR EXISTS( SELECT TOP 1 1 
			   FROM Engagement e WITH (NOLOCK) 
			   INNER JOIN BOCoManageWkgrp bow WITH (NOLOCK) ON bow.BillingOfficeId = e.BillingOfficeId 
			   INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.WorkgroupId = bow.WorkgroupId  
					AND wm.ResourceId = @UserId  
					AND wm.Historical = 0x00 
					AND e.EngagementId = ta.EngagementId );
";

        /// <inheritdoc />
        public string GetInsertQuery()
        {
            return InsertStatement;
        }
    }
}
