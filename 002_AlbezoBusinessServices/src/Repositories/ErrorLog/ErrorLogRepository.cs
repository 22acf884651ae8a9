/*
 * Reads and writes rows of the ErrorLog table through Dapper. Each call opens its own connection
 * from ConnectionFactory and disposes it when the call ends, and no state is kept between calls.
 * ErrorLogDTO binds by property name to the insert's parameters and is also the row shape returned
 * by the process lookup. One Get overload returns all rows of one process, joined to session and
 * resource data. The other returns task-level errors for either a process or a project, never
 * both, wrapped in an ErrorLogs object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.WebEntities.ErrorLog;
using Albezo.CommonServices.Framework;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.WebApi.Models;
using Dapper;
using static Dapper.SqlMapper;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Repositories.ErrorLog
{
    /// <summary>
    /// Carries one error row. The insert writes every property except ProjectId, Language and
    /// CompanyProfile, which only the lookup overloads read.
    /// </summary>
    public class ErrorLogDTO
    {
        public string CompanyProfile { get; set; }
        public Guid CreatedBy { get; set; }
        public int ErrorCode { get; set; }
        /// <summary>
        /// Left null by the process lookup, whose query returns the message inside SubItemName
        /// instead.
        /// </summary>
        public string ErrorMessage { get; set; }
        public string ErrorType { get; set; }
        public Guid ItemId { get; set; }
        public string ItemType { get; set; }
        public string Language { get; set; }
        /// <summary>
        /// On the process lookup this is filled from the settings SessionId, which the join makes
        /// equal to ErrorLog.ProcessId.
        /// </summary>
        public Guid ProcessId { get; set; }
        public Guid ProjectId { get; set; }
        public Guid ResourceId { get; set; }
        public string Source { get; set; }
        public Guid SubItemId { get; set; }
        /// <summary>
        /// On the process lookup this holds the error message, with the resource name appended in
        /// parentheses when a resource matches; message "Rate missing" with resource "R1" gives
        /// "Rate missing (R1)".
        /// </summary>
        public string SubItemName { get; set; }
    }

    /// <summary>
    /// Provides methods that are used to perform CRUD operations over ErrorLog data.
    /// </summary>
    public class ErrorLogRepository : IErrorLogRepository
    {
        #region Fields
        #region Private or Protected

        /// <summary> 
        /// Query to delete error log records.
        /// </summary>
        private const string DeleteErrorLogSql = @"
        DELETE [dbo].[ErrorLog]
        WHERE ItemId = @ItemId

        ";

        /// <summary> 
        /// Query to insert an error log record.
        /// </summary>
        private const string InsertErrorLogSql = @"
        INSERT INTO [dbo].[ErrorLog] ( ProcessId, Source, ItemType, ItemId, SubItemId, SubItemName, ResourceId, ErrorType, ErrorCode, CreatedOn, CreatedBy, ErrorMessage)
        VALUES (@ProcessId, @Source, @ItemType, @ItemId, @SubItemId, @SubItemName, @ResourceId, @ErrorType, @ErrorCode, getdate(), @CreatedBy, @ErrorMessage)

        ";


        /// <summary>
        /// This Query is the retrieval query for fetching exception details based on the supplied search criteria.
        /// </summary>
        private const string RetrievalQuery = @"

            SELECT ta.TaskId TaskId, er.ErrorType ErrorType, er.ErrorCode ErrorCode, isNull(er.ErrorMessage,'') Description            
            FROM  ErrorLog er WITH (NOLOCK)            
            INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskId=er.ItemId AND ta.ResourceId=er.ResourceId
            INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId=er.ItemId 
            LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId=er.ResourceId
            WHERE er.ProcessId=@ProcessId AND er.ItemType='TA'
            UNION
            SELECT t.TaskId TaskId, er.ErrorType ErrorType, er.ErrorCode ErrorCode, isNull(er.ErrorMessage,'') Description            
            FROM  ErrorLog er WITH (NOLOCK)            
            INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId=er.ItemId 
            WHERE er.ProcessId=@ProcessId AND er.ItemType='T'
            ORDER BY TaskId, ErrorType

        ";

        /// <summary>
        /// This Query is the retrieval query for fetching exception details based on the supplied search criteria.
        /// </summary>
        private const string RetrievalQueryByProjectId = @"

            SELECT ta.TaskId TaskId, er.ErrorType ErrorType, er.ErrorCode ErrorCode, isNull(er.ErrorMessage,'') Description                        
            FROM  ErrorLog er WITH (NOLOCK)            
            INNER JOIN TaskActivation ac WITH (NOLOCK) ON ac.BackgroundProcessId=er.ProcessId AND ac.ProjectId=@ProjectId
            INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskId=er.ItemId AND ta.TaskAssignmentId = er.SubItemId AND ta.ResourceId=er.ResourceId
            INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId=er.ItemId 
            LEFT JOIN Resources r WITH (NOLOCK) ON r.ResourceId=er.ResourceId
            WHERE er.ItemType='TA'
            UNION
            SELECT t.TaskId TaskId, er.ErrorType ErrorType, er.ErrorCode ErrorCode, isNull(er.ErrorMessage,'') Description                        
            FROM  ErrorLog er WITH (NOLOCK)            
            INNER JOIN TaskActivation ac WITH (NOLOCK) ON ac.BackgroundProcessId=er.ProcessId AND ac.ProjectId=@ProjectId
            INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId=er.ItemId 
            WHERE er.ItemType='T'
            ORDER BY TaskId, ErrorType
        ";

        /// <summary>
        /// This Query is the retrieval query for fetching the errors of a process.
        /// </summary>
        private const string getErrorsForReplaceActualWithPlannedSql = @"
                    SELECT  s.SessionId AS ProcessId, s.ProjectId, s.ResourceId, e.ErrorCode, e.ErrorType,
                        e.ItemType, e.ItemId, e.Source, e.SubItemId, e.CreatedBy,
                        isNull(e.ErrorMessage,'') + CASE WHEN r.ResourceId IS NULL THEN '' ELSE ' (' + r.Name + ')' END AS SubItemName
                    FROM [~PPWSettings] s WITH (NOLOCK)
                    INNER JOIN ErrorLog e WITH (NOLOCK) ON s.SessionId = e.ProcessId
                    LEFT OUTER JOIN Resources r WITH (NOLOCK) ON e.ResourceId = r.ResourceId 
                    WHERE e.ProcessId = @ProcessId
                ";
        #endregion
        #endregion

        #region Methods
        #region Public

        /// <summary>
        /// This method will delete ErrorLog records for a given ItemId.
        /// </summary>
        /// <param name="itemId">ItemId whose error log records should be deleted.</param>
        public void Delete(Guid itemId)
        {
            // The connection is disposed when the block ends, also when Execute throws.
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // Removes every row with this ItemId, whatever its process; no matching rows is
                // not an error.
                connection.Execute(DeleteErrorLogSql, new { ItemId = itemId });
            }
        }

        /// <summary>
        /// Returns the error rows of one process as a list, empty when none match. Only errors
        /// whose process has a session row in [~PPWSettings] come back, because of the inner join.
        /// resourceId and projectId are not SQL parameters: they go with the query text to
        /// TempDbUtility.ParseQueryForTempDb, and the text it returns is what runs.
        /// </summary>
        public IEnumerable<ErrorLogDTO> Get(Guid resourceId, Guid projectId, Guid processId)
        {
            List<ErrorLogDTO> errorrLogs = new List<ErrorLogDTO>();
            // An empty id is rejected before any connection is opened.
            if (processId == Guid.Empty)
            {
                throw new ArgumentOutOfRangeException("ProcessId", "ProcessId should be assigned with the value.");
            }

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
               // Dapper maps columns to DTO properties by name and buffers all rows. A command
               // timeout of 0 is treated by ADO.NET as no time limit.
               errorrLogs = connection.Query<ErrorLogDTO>(
                                TempDbUtility.ParseQueryForTempDb(getErrorsForReplaceActualWithPlannedSql, resourceId, projectId, true),
                                new { ProcessId = processId },
                                null, true, 0, CommandType.Text
                             ).ToList(); 
            }
            return errorrLogs;
        }

        /// <summary>
        /// Exactly one of ProcessId and ProjectId must be non-empty, so exactly one of the two
        /// queries runs and fills the returned ErrorLogs.
        /// </summary>
        public ErrorLogs Get(ErrorLogDTO errorLogDTO)
        {
            ErrorLogs errorEntity = new ErrorLogs();
            // With both ids empty there is nothing to filter on.
            if (errorLogDTO.ProcessId.Equals(Guid.Empty) && errorLogDTO.ProjectId.Equals(Guid.Empty))
            {
                throw new ArgumentOutOfRangeException("ProjectId,ProcessId", "Either ProjectId or ProcessId should be assigned with the value.");
            }

            if (!errorLogDTO.ProcessId.Equals(Guid.Empty) && !errorLogDTO.ProjectId.Equals(Guid.Empty))
            {
                // With both ids set the call is rejected, because the two query paths are
                // exclusive.
                throw new ArgumentOutOfRangeException("ProjectId,ProcessId", "Both ProjectId and ProcessId cannot be assigned with the value.");
            }

            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                if (!errorLogDTO.ProcessId.Equals(Guid.Empty))
                {
                    var parameter = new
                    {
                        Language = errorLogDTO.Language,
                        IsPSO = string.Compare(errorLogDTO.CompanyProfile, "PSO", StringComparison.OrdinalIgnoreCase) == 0,
                        ProcessId = errorLogDTO.ProcessId
                    };
                  
                    // RetrievalQuery joins 'TA' rows to the assignment with the same task and
                    // resource, and 'T' rows to the task only, so rows whose ItemId has no task
                    // are dropped. UNION removes duplicate rows, and the output is sorted by
                    // TaskId, then ErrorType.
                    using (var results = connection.QueryMultiple(RetrievalQuery, parameter))
                    {
                        // Reads the single result set buffered and appends each entity to
                        // ErrorLogEntities; a null message arrives as an empty Description.
                        results.Read<ErrorLogEntity>(true).ToList().ForEach(x => { errorEntity.ErrorLogEntities.Add(x); });
                    }
                }

                if (!errorLogDTO.ProjectId.Equals(Guid.Empty))
                {
                    // No ProcessId is supplied on this path; RetrievalQueryByProjectId filters by
                    // @ProjectId only.
                    var parameter = new
                    {
                        Language = errorLogDTO.Language,
                        IsPSO = string.Compare(errorLogDTO.CompanyProfile, "PSO", StringComparison.OrdinalIgnoreCase) == 0,
                        ProjectId = errorLogDTO.ProjectId
                    };
                    // Errors are linked through TaskActivation rows whose BackgroundProcessId
                    // equals the error's ProcessId, which collects errors from every activation
                    // process of the project. Assignment rows must also match SubItemId to the
                    // assignment id.
                    using (var results = connection.QueryMultiple(RetrievalQueryByProjectId, parameter))
                    {
                        results.Read<ErrorLogEntity>(true).ToList().ForEach(x => { errorEntity.ErrorLogEntities.Add(x); });
                    }
                }
                // When no row matches, the ErrorLogs is returned with nothing added.
                return errorEntity;
            }
        }

        /// <summary>
        /// This method will insert an error.
        /// </summary>
        /// <param name="errorLogDTO">Error object.</param>
        public void Insert(ErrorLogDTO errorLogDTO)
        {
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // CreatedOn is set by getdate() on the server, not taken from the DTO.
                connection.Execute(InsertErrorLogSql, errorLogDTO);
            }
        }

        /// <summary>
        /// This method will insert a list of errors.
        /// </summary>
        /// <param name="errors">Error objects.</param>
        public void Insert(IEnumerable<ErrorLogDTO> errors)
        {
            // All rows share one connection, and the loop opens no transaction, so a failure part
            // way leaves the earlier rows inserted. An empty sequence inserts nothing.
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                foreach (ErrorLogDTO errorLogDTO in errors)
                {
                    connection.Execute(InsertErrorLogSql, errorLogDTO);
                }
            }
        }
        #endregion
        #endregion
    }
}
