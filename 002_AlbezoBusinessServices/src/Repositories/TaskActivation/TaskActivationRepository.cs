namespace Albezo.BusinessServices.Repositories.TaskActivation
{
    using System;
    using System.Linq;
    using Albezo.BusinessServices.WebEntities.TaskActivation;
    using Albezo.CommonServices.Framework;
    using Albezo.CommonServices.Messaging;
    using Albezo.WebApi.Models.TaskActivation;
    using Dapper;

    /// <summary>
    /// TaskActivation Repository class define its method
    /// </summary>
    public class TaskActivationRepository : ITaskActivationRepository, IPublisherRepository
    {
        /// <summary>
        /// Base query for select from TaskActivation and TaskActivationStatus tables
        /// </summary>
        private const string RetrievalQuery = @"
            SELECT t.BackgroundProcessId BackgroundProcessId, t.JobId JobId, t.ResourceId ResourceId, t.ProjectId ProjectId, 
                   t.EmailNotification EmailNotification, t.Status Status,                   
                   CASE ISNULL(ts.PageContentId,0)  WHEN  0 THEN 'X-'+ ISNULL(ts.Description,'') 
                   ELSE
                        CASE @ITDFlag WHEN 0x0 THEN p.ContentShort 
                        ELSE isnull(p.ContentITD, p.ContentShort) 
                        END 
                   END AS Description
            FROM   TaskActivation t WITH (nolock) 
            INNER JOIN TaskActivationStatus ts  WITH (nolock) ON ts.Id = t.Status
            LEFT JOIN PageContent p  WITH (NOLOCK) ON p.PageContentId=ts.PageContentId AND p.Language=@Lang
            WHERE  t.BackgroundProcessId  = @BackgroundProcessId 
        ";

        /// <summary>
        /// Base query for insert into TaskActivation table
        /// </summary>
        private const string InsertTaskActivationSql = @"
        IF EXISTS(SELECT TOP 1 1 FROM [dbo].[TaskActivation] ta WITH (NOLOCK) WHERE ta.BackgroundProcessId = @BackgroundProcessId)
        BEGIN
            UPDATE [dbo].[TaskActivation] SET
                JobId=@JobId, ResourceId=@ResourceId, ProjectId=@ProjectId, Status=@Status, EmailNotification=@EmailNotification, UpdatedOn=getdate()
            WHERE BackgroundProcessId = @BackgroundProcessId
        END
        ELSE
        BEGIN
            INSERT INTO [dbo].[TaskActivation] (JobId, BackgroundProcessId, ResourceId, ProjectId, Status, EmailNotification, CreatedOn) 
            VALUES (@JobId, @BackgroundProcessId, @ResourceId, @ProjectId, @Status, @EmailNotification, getdate())
        END
        ";

        /// <summary>
        /// Base query for update TaskActivation table
        /// </summary>
        private const string UpdateTaskActivationSql = @"
        UPDATE [dbo].[TaskActivation] SET JobId=@JobId, Status=@Status, UpdatedOn=getdate() 
        WHERE BackgroundProcessId = @BackgroundProcessId
        ";

        /// <summary>
        /// Base query for update task activation status from TaskActivation table
        /// </summary>
        private const string UpdateTaskActivationStatusSql = @"
        UPDATE [dbo].[TaskActivation] SET Status=@Status, UpdatedOn=getdate() 
        WHERE BackgroundProcessId = @BackgroundProcessId
        ";

        /// <summary>
        /// Base query for update TaskActivation table
        /// </summary>
        private const string UpdateTaskEmailNotificationSql = @"
        UPDATE [dbo].[TaskActivation] SET EmailNotification=0x1, UpdatedOn=getdate() 
        WHERE BackgroundProcessId = @BackgroundProcessId AND Status IN (1, 2)
        ";

        /// <summary>
        /// Returns a TaskActivation entity (with the given identity) from the data store
        /// </summary>
        /// <param name="backgroundProcessId">background process id</param>
        /// <param name="language">language</param>
        /// <param name="companyProfile">company profile</param>
        /// <returns>TaskActivationEntity</returns>
        public TaskActivationEntity Get(Guid backgroundProcessId, string language, string companyProfile)
        {
            // Each call opens its own connection and disposes it on exit, so these methods share
            // no transaction.
            using (var conn = ConnectionFactory.GetConnection())
            {
                // The company profile is matched to "ITD" ignoring case, and a null profile gives
                // false. Dapper sends the flag as a bit. When it is set, the query prefers
                // ContentITD and falls back to ContentShort when that is null.
                var param = new { BackgroundProcessId = backgroundProcessId, Lang = language, ITDFlag = string.Compare(companyProfile, "ITD", true) == 0 ? true : false };

                // This returns null when no row exists for the id. It throws if the query yields
                // more than one row, which happens when PageContent holds several rows for the
                // same content id and language. When the status has no PageContentId, Description
                // is the raw status text prefixed with "X-". When a content id exists but has no
                // row in the requested language, Description is null.
                return conn.Query<TaskActivationEntity>(RetrievalQuery, param).SingleOrDefault();
            }
        }

        /// <summary>
        /// Inserts a TaskActivation entity into the data store
        /// </summary>
        /// <param name="backgroundProcessId">background process id</param>
        /// <param name="jobId">job id</param>
        /// <param name="resourceId">resource id</param>
        /// <param name="projectId">project id</param>
        /// <param name="status">status</param>
        /// <param name="emailNotification">email notification</param>
        public void Insert(Guid backgroundProcessId, int jobId, Guid resourceId, Guid projectId, TaskActivationStatus status, bool emailNotification)
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                // Dapper sends Status as the enum's underlying integer, which must match
                // TaskActivationStatus.Id for the join in Get.
                var param = new
                {
                    BackgroundProcessId = backgroundProcessId,
                    JobId = jobId,
                    ResourceId = resourceId,
                    ProjectId = projectId,
                    Status = status,
                    EmailNotification = emailNotification
                };

                // This is an upsert keyed on BackgroundProcessId. Calling it again with the same
                // id overwrites JobId, ResourceId, ProjectId, Status and EmailNotification and
                // stamps UpdatedOn, while CreatedOn keeps its first value.
                conn.Execute(InsertTaskActivationSql, param);
            }
        }

        /// <summary>
        /// Update TaskActivation table
        /// </summary>
        /// <param name="backgroundProcessId">background process id</param>
        /// <param name="jobId">jobId</param>
        /// <param name="status">status</param>
        public void Update(Guid backgroundProcessId, int jobId, TaskActivationStatus status)
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                var param = new
                {
                    BackgroundProcessId = backgroundProcessId,
                    JobId = jobId,
                    Status = status
                };

                // This changes only JobId and Status. Resource, project and the e-mail flag stay
                // as they are. If no row has this id, nothing changes and no error is raised.
                conn.Execute(UpdateTaskActivationSql, param);
            }
        }

        /// <summary>
        /// Update TaskActivation status from TaskActivation table
        /// </summary>
        /// <param name="backgroundProcessId">background process id</param>
        /// <param name="status">status</param>
        public void Update(Guid backgroundProcessId, TaskActivationStatus status)
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                var param = new
                {
                    BackgroundProcessId = backgroundProcessId,
                    Status = status
                };

                // This changes only Status, and does nothing if no row has this id.
                conn.Execute(UpdateTaskActivationStatusSql, param);
            }
        }

        /// <summary>
        /// Update TaskActivation table
        /// </summary>
        /// <param name="backgroundProcessId">background process id</param>
        public void UpdateEmailNotification(Guid backgroundProcessId)
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                var param = new 
                { 
                    BackgroundProcessId = backgroundProcessId 
                };

                // The flag is set only while Status is 1 or 2. For any other status, or an unknown
                // id, the call changes nothing and reports nothing, because the affected row count
                // is discarded.
                conn.Execute(UpdateTaskEmailNotificationSql, param);
            }
        }
    }
}
