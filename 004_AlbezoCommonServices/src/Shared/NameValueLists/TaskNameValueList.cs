/*
 * Builds read-only lists of task Guids and names from the database. Each static factory hands a
 * criteria object to the CSLA data portal, which runs the DataPortal_Fetch overload whose
 * parameter type matches that criteria, so each factory pairs with one fetch method and one query.
 * Every fetch unlocks the list, turns off change notifications, adds one TaskId/Name pair per row,
 * and then relocks the list and turns notifications back on. The nested criteria classes carry the
 * filter values as registered CSLA properties so they can travel through the portal.
 */
using System;
using Albezo.CommonServices.BO;
using System.Text;
using Csla;
using System.Data.Common;
using System.Data;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keys are task Guids and values are task names, matching the two generic arguments and the
    /// GetGuid/GetString pair each fetch adds.
    /// </summary>
    [Serializable()]
    public class TaskNameValueList : CPNameValueListBase<Guid, string>
    {
        /// <summary>
        /// Returns the list of all tasks associated to this project Id
        /// </summary>
        /// <param name="ProjectId">Project id to filter</param>
        /// <returns></returns>
        public static TaskNameValueList GetProjectRelatedTasks(Guid ProjectId)
        {
            // SingleCriteria wraps the project Guid so the portal routes to the fetch that filters
            // Tasks by ProjectId and drops deleted rows. That query has no ORDER BY, so the result
            // is unordered.
            return DataPortal.Fetch<TaskNameValueList>(new SingleCriteria<TaskNameValueList, Guid>(ProjectId));
        }

        /// <summary>
        /// Gets the list of Project-Related Tasks available to the User via a specific Resource Role to include in a Resource Request.
        /// </summary>
        /// <param name="resourceId">The Resource Id on which to Filter the Results</param>
        /// <param name="projectId">The Project Id to be included on the Filter</param>
        /// <param name="searchString">The starting string on which to Search for a Match in the Name of a Task</param>
        /// <param name="maxRecords">The Maximum Limit of Records to Fetch.</param>
        /// <returns>A TaskNameValueList Containing all Matching Tasks for the specified Resoruce and Project</returns>
        public static TaskNameValueList GetProjectRelatedTasksForResourceRequest(Guid resourceId, Guid projectId,
            string searchString, short maxRecords)
        {
            // maxRecords is a short here, and the fetch passes maxRecords + 1 to the database
            // function, so the list can come back with one more row than asked for.
            return DataPortal.Fetch<TaskNameValueList>(
                new CriteriaGetProjectRelatedTasksForResourceRequest(resourceId, projectId, searchString, maxRecords));
        }

        /// <summary>
        /// Returns each non-deleted task that has at least one time entry dated from StartDate to
        /// EndDate inclusive, ordered by task name. Time entries with InvoiceStatus 3 are ignored.
        /// </summary>
        public static TaskNameValueList GetTasksWithinPeriod(SmartDate StartDate, SmartDate EndDate)
        {
            return DataPortal.Fetch<TaskNameValueList>(new CriteriaGetTasksWithinPeriod(StartDate, EndDate));
        }

        /// <summary>
        /// Return All Tasks Accessible to the User
        /// </summary>
        /// <param name="searchString"></param>
        /// <param name="maxRecords"></param>
        /// <returns></returns>
        public static TaskNameValueList GetTasks(string searchString, int maxRecords)
        {
            // searchString goes into a LIKE unchanged, so the caller supplies any % or _
            // wildcards. With maxRecords 20, up to 21 rows come back.
            return DataPortal.Fetch<TaskNameValueList>(new CriteriaGetTasks(searchString, maxRecords));
        }

        /// <summary>
        /// Returns only the leaf tasks of the project, meaning tasks with no non-deleted task
        /// beneath them in the wbs numbering.
        /// </summary>
        public static TaskNameValueList GetTasksForBudgetServices(Guid projectId)
        {
            return DataPortal.Fetch<TaskNameValueList>(new CriteriaGetTasksForBudgetService(projectId));
        }

        #region Data Access

        protected void DataPortal_Fetch(CriteriaGetTasks criteria)
        {
            // Notifications are turned off and the list unlocked so rows can be added without a
            // ListChanged event for each one.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();
            // TOP takes one row more than MaxRecords. MaxRecords 20 yields at most 21 rows, so a
            // count above 20 shows the search matched more names than the limit.
            sqlCommand.Append("SELECT TOP ( @MaxRecords + 1 ) t.TaskId, t.Name ");
            // Only tasks marked Accessible=1 in AccessCheck_Task are returned. NOLOCK reads
            // without taking shared locks, so rows from uncommitted writes may appear.
            sqlCommand.Append("FROM AccessCheck_Task at WITH (NOLOCK) ");
            sqlCommand.Append("INNER JOIN Tasks t WITH (NOLOCK) ON at.TaskId=t.TaskId ");
            sqlCommand.Append("WHERE at.Accessible=1 AND t.Deleted=0 ");
            // The search string is the whole pattern and '|' is its escape character, so '|%' or
            // '|_' matches a literal percent or underscore. For example, 'ab|%%' finds names
            // starting with 'ab%'.
            sqlCommand.Append("AND t.Name LIKE @SearchString ESCAPE '|' ");
            sqlCommand.Append("ORDER BY t.Name");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("TaskId"),
                            dr.GetString("Name")));
                    }
                }
            }
            // Relocking after the load hands callers a list they cannot modify. Notifications come
            // back only after every row is in, so none fired during the fill.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(SingleCriteria<TaskNameValueList, Guid> criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();
            // No ORDER BY here, so the rows come in whatever order the database returns them.
            sqlCommand.Append("SELECT TaskId, Name FROM Tasks T  WITH (NOLOCK) WHERE projectid=@projectId AND T.Deleted=0");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                // criteria.Value is the project Guid wrapped by GetProjectRelatedTasks.
                db.AddInParameter(cmd, "@projectId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("TaskId"), dr.GetString("Name")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetTasksWithinPeriod criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sqlCommand = new StringBuilder();
            // DISTINCT collapses the many time entries a task can have in the period into one row
            // per task.
            sqlCommand.Append("SELECT DISTINCT T.TaskId, TA.Name AS TaskName ");
            sqlCommand.Append("FROM Time T WITH (NOLOCK) ");
            // The InvoiceStatus test sits in the inner join's ON clause, where it filters the same
            // as it would in WHERE: time rows with status 3 never contribute a task.
            sqlCommand.Append("INNER JOIN Tasks TA WITH (NOLOCK) ON TA.TaskId = T.TaskId AND TA.Deleted = CAST(0 AS BIT) AND T.InvoiceStatus <> 3 ");
            // BETWEEN includes both ends, so a task whose only entry falls on EndDate is still
            // listed.
            sqlCommand.Append("WHERE T.TimeDate BETWEEN @StartDate AND @EndDate ORDER BY TA.Name");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                // DbType.Date passes only the date part of each SmartDate.
                db.AddInParameter(cmd, "@StartDate", DbType.Date, criteria.StartDate);
                db.AddInParameter(cmd, "@EndDate", DbType.Date, criteria.EndDate);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("TaskId"), dr.GetString("TaskName")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetTasksForBudgetService criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sqlCommand = new StringBuilder();

            sqlCommand.Append("SELECT t.TaskId, t.Name FROM Tasks t WITH (NOLOCK) ");
            // 0x0 is a zero binary literal compared with Deleted, matching non-deleted tasks as
            // Deleted=0 does in the other queries.
            sqlCommand.Append("WHERE t.ProjectID = @projectId AND t.Deleted=0x0 ");
            sqlCommand.Append("AND NOT Exists(Select 1 from Tasks WITH (NOLOCK) Where wbs like t.wbs + '.%' ");
            sqlCommand.Append("                and ProjectId = @projectId and Deleted=0x0) ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                db.AddInParameter(cmd, "@projectId", DbType.Guid, criteria.ProjectId);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("TaskId"), dr.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetProjectRelatedTasksForResourceRequest criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            // Filtering is left to FT_GetResourceRequestTasks, which receives all four criteria
            // values; this method only reads its TaskId and Name columns.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, "SELECT * FROM [dbo].[FT_GetResourceRequestTasks](@ResourceId, @ProjectId, @Name, @MaxRecords)"))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@projectId", DbType.Guid, criteria.ProjectId);
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                // short + 1 is computed as an int, so even short.MaxValue becomes 32768 without
                // wrapping. A maxRecords of 50 sends 51.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("TaskId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion Data Access

        #region Criteria

        /// <summary>
        /// Carries the start and end dates for GetTasksWithinPeriod as registered properties so the
        /// criteria can be serialized through the data portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetTasksWithinPeriod : CPCriteriaBase<CriteriaGetTasksWithinPeriod>
        {
            internal SmartDate StartDate
            {
                // ReadProperty and LoadProperty skip CSLA authorization and rule checks, which
                // these plain criteria values do not use.
                get { return ReadProperty(StartDateProperty); }
                set { LoadProperty(StartDateProperty, value); }
            }

            internal SmartDate EndDate
            {
                get { return ReadProperty(EndDateProperty); }
                set { LoadProperty(EndDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> StartDateProperty =
                RegisterProperty<SmartDate>(c => c.StartDate);

            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);

            /// <summary>
            /// The parameterless constructor lets the data portal create an instance when it
            /// deserializes the criteria.
            /// </summary>
            internal CriteriaGetTasksWithinPeriod()
            {

            }

            internal CriteriaGetTasksWithinPeriod(SmartDate StartDate, SmartDate EndDate)
            {
                this.StartDate = StartDate;
                this.EndDate = EndDate;
            }
        }

        /// <summary>
        /// Carries the LIKE pattern and the int row limit for GetTasks.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetTasks : CPCriteriaBase<CriteriaGetTasks>
        {
            #region Properties

            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            internal int MaxRecords
            {
                get { return ReadProperty<int>(MaxRecordsProperty); }
                set { LoadProperty<int>(MaxRecordsProperty, value); }
            }

            #endregion Properties

            #region Properties Info

            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            #endregion Properties Info

            internal CriteriaGetTasks()
            {

            }
            internal CriteriaGetTasks(string searchString, int maxRecords)
            {
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Carries the project Guid for GetTasksForBudgetServices.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetTasksForBudgetService : CPCriteriaBase<CriteriaGetTasksForBudgetService>
        {
            #region Properties

            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty<Guid>(ProjectIdProperty, value); }
            }

            #endregion Properties

            #region Properties Info

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            #endregion Properties Info

            internal CriteriaGetTasksForBudgetService()
            {
                /* Required by Child Data Portal */
            }

            internal CriteriaGetTasksForBudgetService(Guid projectId)
            {
                ProjectId = projectId;
            }
        }

        /// <summary>
        /// Carries the resource, project, name pattern and short row limit for
        /// GetProjectRelatedTasksForResourceRequest.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProjectRelatedTasksForResourceRequest : CPCriteriaBase<CriteriaGetProjectRelatedTasksForResourceRequest>
        {
            #region Properties

            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty<Guid>(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            internal short MaxRecords
            {
                get { return ReadProperty<short>(MaxRecordsProperty); }
                set { LoadProperty<short>(MaxRecordsProperty, value); }
            }

            #endregion Properties

            #region Properties Info

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal static PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);

            #endregion Properties Info

            internal CriteriaGetProjectRelatedTasksForResourceRequest()
            {
            }

            internal CriteriaGetProjectRelatedTasksForResourceRequest(Guid resourceId, Guid projectId,
                string searchString, short maxRecords)
            {
                ResourceId = resourceId;
                ProjectId = projectId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        #endregion Criteria
    }
}
