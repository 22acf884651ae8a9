/*
 * Builds read-only lists of work-location id and name pairs from SQL Server for plain group,
 * expense, timesheet, project, engagement, time-entry and free-text look-ups. Each public static
 * factory wraps its arguments in a criteria object and calls DataPortal.Fetch. CSLA then runs the
 * DataPortal_Fetch overload whose parameter type matches that criteria. Every fetch follows the
 * same order: mute list-changed events and unlock the list, run parameterized SQL text, add one
 * NameValuePair per row, then lock the list and turn events back on. Only the plain group look-up
 * goes through the memory cache; every other factory queries the database on each call.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using System.Web;
using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;
using Microsoft.SqlServer.Server;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Marked Serializable, which the CSLA data portal needs for objects it may move between
    /// processes.
    /// </summary>
    [Serializable]
    public class WorkLocationNameValueList : CPNameValueListBase<Guid, String>
    {
        #region Constructor

        /// <summary>
        /// Left public and empty; the data portal creates the instance before calling the matching
        /// DataPortal_Fetch overload.
        /// </summary>
        public WorkLocationNameValueList()
        {
        }

        #endregion

        #region Factory methods

        /// <summary>
        /// The cache key is the fixed WorkLocationNameValueList key followed by the group id, so
        /// pattern and count never change what is cached. The whole group list is stored, and
        /// pattern and count (defaults null and 0) are handed to Filter on every call.
        /// </summary>
        public static WorkLocationNameValueList GetWorkLocations(Guid workLocationGroupId, String pattern = null, Int32 count = 0)
        {
            // A null result is a cache miss. The read and the write below build the key the same
            // way and both use CacheRegion.None; changing one without the other would stop cache
            // hits.
            WorkLocationNameValueList filteredList = CPCache.MemCache<WorkLocationNameValueList>.CacheGet(CPCache.CacheKeys.WorkLocationNameValueList + workLocationGroupId.ToString(), CPCache.CacheRegion.None); 
            if (filteredList == null)
            {
                filteredList = DataPortal.Fetch<WorkLocationNameValueList>(new SingleCriteria<WorkLocationNameValueList, Guid>(workLocationGroupId));
                // Stores the unfiltered fetch under the key used for the read, so the next call
                // for this group skips the database.
                filteredList.CachePut(CPCache.CacheKeys.WorkLocationNameValueList + workLocationGroupId.ToString(), CPCache.CacheRegion.None, null);
            }

            // Filter runs on both the hit and the miss path after caching, so the cached entry
            // always stays the full group.
            return Filter<WorkLocationNameValueList>(filteredList, pattern, count);
        }
        /// <summary>
        /// For a caller that already knows the all-locations flag. With false the results are
        /// limited to the project's locations in DefaultWorkLocationGroupId. With true every
        /// location of that group is returned and projectId is ignored.
        /// </summary>
        public static WorkLocationNameValueList GetWorkLocationForExpense(Guid projectId, Boolean AllLocations, Guid DefaultWorkLocationGroupId)
        {
           return DataPortal.Fetch<WorkLocationNameValueList>(new CriteriaGetWorkLocationForExpense(projectId, AllLocations, DefaultWorkLocationGroupId)); 
        }
        /// <summary>
        /// Search form of the expense look-up. Instead of taking the all-locations flag from the
        /// caller, the fetch reads it from the project's ProjectWorkDefaults row, then matches
        /// searchString anywhere in the name.
        /// </summary>
        public static WorkLocationNameValueList GetWorkLocationForExpense(Guid projectId, Guid DefaultWorkLocationGroupId,String searchString)
        {
            return DataPortal.Fetch<WorkLocationNameValueList>(new
                CriteriaGetWLocationsForExpenseBySearch(projectId, DefaultWorkLocationGroupId, searchString));
        }

        /// <summary>
        /// Returns the locations linked to the engagement of the given request, limited to one
        /// work-location group.
        /// </summary>
        public static WorkLocationNameValueList GetWorkLocationForTimesheet(Guid worklocationgroupid, Guid requestid)
        {
            return DataPortal.Fetch<WorkLocationNameValueList>(new CriteriaGetWorkLocationForTimesheet(worklocationgroupid, requestid));
        }
        
        /// <summary>
        /// Returns up to maxRecords + 1 locations, falling back from project locations to
        /// engagement locations to the whole group. searchString is used as the LIKE pattern
        /// exactly as given, so the caller supplies any wildcards.
        /// </summary>
        public static WorkLocationNameValueList GetProjectWorkLocationsByInputLetter(Guid projectId, Guid workLocationGroupId, String searchString, int maxRecords)
        {
            return DataPortal.Fetch<WorkLocationNameValueList>(new CriteriaGetProjectWorkLocationsByInputLetter(projectId, workLocationGroupId, searchString, maxRecords));
        }

        /// <summary>
        /// Engagement counterpart of the project search: the engagement's own locations if it has
        /// any, otherwise the whole group, with the same row limit and pattern rules.
        /// </summary>
        public static WorkLocationNameValueList GetEngagementWorkLocationsByInputLetter(Guid engagementId, Guid workLocationGroupId, String searchString, int maxRecords)
        {
            return DataPortal.Fetch<WorkLocationNameValueList>(new CriteriaGetEngagementWLByInputLetter(engagementId, workLocationGroupId, searchString, maxRecords));
        }

        /// <summary>
        /// The choice of locations is left to a database table function. No row limit is passed,
        /// and searchString reaches the function unchanged.
        /// </summary>
        public static WorkLocationNameValueList GetWorkLocationsForTimeByInputLetter(Guid resourceId, Guid taskId, Guid workLocationGroupId, String searchString)
        {
            return DataPortal.Fetch<WorkLocationNameValueList>(new CriteriaGetWorkLocationsForTimeByInputLetter(resourceId, taskId, workLocationGroupId, searchString));
        }

        /// <summary>
        /// Returns a fixed first entry followed by up to maxRecords + 1 group locations whose names
        /// contain searchString. The fetch reads the current HTTP request, so it can only run
        /// inside a web request.
        /// </summary>
        public static WorkLocationNameValueList GetWorkLocationByInputLetter(Guid workLocationGroupId, String searchString, int maxRecords)
        {
            return DataPortal.Fetch<WorkLocationNameValueList>(new CriteriaGetWorkLocationByInputLetter(workLocationGroupId, searchString, maxRecords));
        }

        #endregion

        #region  Data Access

        /// <summary>
        /// Handles the SingleCriteria fetch from GetWorkLocations: every non-deleted location of
        /// the group, ordered by name.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<WorkLocationNameValueList, Guid> criteria)
        {
            // A read-only CSLA list rejects Add, so the list is unlocked while rows load and
            // events stay muted until the end. Every fetch below uses the same pairing and
            // restores both flags afterwards.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();
            cmdText.Append("SELECT WorkLocationId, Name ");
            cmdText.Append("FROM WorkLocations WITH (NOLOCK) ");
            // 0x0 is a binary literal that SQL Server converts to the bit column's false value;
            // the other queries write the same test as CAST(0 AS BIT).
            cmdText.Append("WHERE WorkLocationGroupId = @WorkLocationGroupId AND Deleted = 0x0 ");
            cmdText.Append("ORDER BY Name ");

            using (var command = CPUtilities.GetSqlStringCommand(database, cmdText.ToString()))
            {
                database.AddInParameter(command, "@WorkLocationGroupId", DbType.Guid, criteria.Value);
                // The using blocks dispose the reader wrapper and the command even if a row read
                // throws.
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // Columns are looked up by name through the wrapper, so renaming the
                        // selected columns means changing these strings as well.
                        Add(new NameValuePair(dr.GetGuid("WorkLocationId"), dr.GetString("Name")));
                    }
                }

            }
            // Locks the list again before events resume, so callers get a read-only list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetWorkLocationForExpense criteria) 
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();
            // The same flag decides both which SQL text is built here and which parameters are
            // bound below.
            if (!criteria.AllLocations)
            {
                cmdText.Append("SELECT WL.WorkLocationId, WL.Name ");
                cmdText.Append("FROM Projectlocations PL WITH (NOLOCK) ");
                cmdText.Append("INNER JOIN WorkLocations WL  WITH (NOLOCK)  ON PL.WorkLocationId = WL.WorkLocationId ");
                // The group test sits in the join condition rather than in WHERE. For an inner
                // join this keeps the same rows: only locations of the default group that are also
                // linked to the project.
                cmdText.Append("INNER Join WorkLocationGroups WLG  WITH (NOLOCK)  ON WL.WorkLocationGroupId = WLG.WorkLocationGroupId and ");
                cmdText.Append("WLG.WorkLocationGroupId=@DefaultWLGroupId ");
                cmdText.Append("WHERE WLG.Deleted = CAST(0 AS BIT) AND WL.Deleted = CAST(0 AS BIT) AND PL.ProjectId = @ProjectID order by Name");
            }
            else 
            {

                // All-locations branch. ProjectId is neither in this text nor bound, so any
                // project id gives the same result.
                cmdText.Append("Select WL.WorkLocationId, WL.Name ");
                cmdText.Append("FROM WorkLocationGroups WLG  WITH (NOLOCK) ");
                cmdText.Append("INNER JOIN WorkLocations WL  WITH (NOLOCK)  ON WL.WorkLocationGroupId = WLG.WorkLocationGroupId AND ");
                cmdText.Append("WLG.WorkLocationGroupId=@DefaultWLGroupId ");
                cmdText.Append("WHERE WLG.Deleted = CAST(0 AS BIT) AND WL.Deleted = CAST(0 AS BIT) order by Name");
            }
            using (var command = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                // @ProjectID is bound only when the project-restricted text was built, mirroring
                // the test above.
                if (!criteria.AllLocations)
                {
                    db.AddInParameter(command, "@ProjectID", DbType.Guid, criteria.ProjectId);
                   
                }
                // @DefaultWLGroupId appears in both query texts, so it is bound in every case.
                db.AddInParameter(command, "@DefaultWLGroupId", DbType.Guid, criteria.DefaultWorkLocationGroupId);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("WorkLocationId"), dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Finds locations through the chain request, then engagement, then engagement locations.
        /// It keeps non-deleted locations whose engagement-location row belongs to the given group.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetWorkLocationForTimesheet criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            
            StringBuilder cmdText = new StringBuilder(388);
            // DISTINCT collapses a location that appears in several joined rows into one entry.
            // The tab characters only lay out the SQL text.
            cmdText.Append("SELECT\tDISTINCT WL.WorkLocationId ");
            cmdText.Append("\t\t, WL.Name ");
            cmdText.Append("FROM\tWorkLocations WL  WITH (NOLOCK) ");
            cmdText.Append("\t\tINNER JOIN EngagementLocations EL  WITH (NOLOCK) ON WL.WorkLocationId = EL.WorkLocationId ");
            // Request is joined on EngagementId. A request id with no matching row yields an empty
            // list.
            cmdText.Append("\t\tINNER JOIN Request R  WITH (NOLOCK) ON EL.EngagementId = R.EngagementId ");
            cmdText.Append("WHERE\tR.RequestId = @RequestID ");
            cmdText.Append("\t\tAND WL.Deleted = 0x0 ");
            // The group test uses the group id stored on EngagementLocations, not the one on
            // WorkLocations.
            cmdText.Append("\t\tAND EL.WorkLocationGroupID = @WorkLocationGroupID ");
            cmdText.Append("ORDER BY WL.Name ");

            using (var command = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                db.AddInParameter(command, "@WorkLocationGroupId", DbType.Guid, criteria.WorkLocationGroupID);
                db.AddInParameter(command, "@RequestID", DbType.Guid, criteria.RequestID);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("WorkLocationId"), dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;

        }
        /// <summary>
        /// Makes two round trips on one database object. First the project's flags decide the
        /// branch, then the chosen search query runs.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetWLocationsForExpenseBySearch criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            // Starts as false, so a project with no ProjectWorkDefaults row gets the
            // project-restricted query.
            Boolean AllLocations = false;
            
            SqlDatabase db = CPUtilities.CreateDatabase();
            DbCommand command=null;
            StringBuilder cmdText = new StringBuilder();

            // Bit operators combine the three columns: AllLocations OR (AllowExpenseLocOverride
            // AND AllowNonProjectLocations). For example 0 | (1 & 1) gives 1, while 0 | (1 & 0)
            // gives 0.
            cmdText.Append("SELECT (AllLocations | (AllowExpenseLocOverride & AllowNonProjectLocations)) AllLocations from ProjectWorkDefaults WITH (NOLOCK) WHERE ProjectId = @ProjectId");

            using (command = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                db.AddInParameter(command, "@ProjectId", DbType.Guid, criteria.ProjectId);
                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // Only the first row is read; any further rows for the project are ignored.
                    if (dataReader.Read())
                    {
                        AllLocations = dataReader.GetBoolean("AllLocations");
                    }
                }
                // The builder is emptied and reused for the second query text.
                cmdText.Clear();
                // False keeps only locations linked to the project through ProjectLocations; true
                // searches the whole default group.
                if (!AllLocations)
                {
                    cmdText.Append("SELECT WL.WorkLocationId, WL.Name ");
                    cmdText.Append("FROM Projectlocations PL WITH (NOLOCK) ");
                    cmdText.Append("INNER JOIN WorkLocations WL  WITH (NOLOCK)  ON PL.WorkLocationId = WL.WorkLocationId ");
                    cmdText.Append("INNER Join WorkLocationGroups WLG  WITH (NOLOCK)  ON WL.WorkLocationGroupId = WLG.WorkLocationGroupId and ");
                    cmdText.Append("WLG.WorkLocationGroupId=@DefaultWLGroupId ");
                    cmdText.Append("WHERE WLG.Deleted = CAST(0 AS BIT) AND WL.Deleted = CAST(0 AS BIT) AND PL.ProjectId = @ProjectID ");
                    // The search text is wrapped in % on both sides, so it matches anywhere in the
                    // name. ESCAPE '|' lets a caller write |% or |_ to match those characters
                    // literally.
                    cmdText.Append(" AND WL.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                    cmdText.Append(" order by Name");
                }
                else
                {

                    cmdText.Append("Select WL.WorkLocationId, WL.Name ");
                    cmdText.Append("FROM WorkLocationGroups WLG  WITH (NOLOCK) ");
                    cmdText.Append("INNER JOIN WorkLocations WL  WITH (NOLOCK)  ON WL.WorkLocationGroupId = WLG.WorkLocationGroupId AND ");
                    cmdText.Append("WLG.WorkLocationGroupId=@DefaultWLGroupId ");
                    cmdText.Append("WHERE WLG.Deleted = CAST(0 AS BIT) AND WL.Deleted = CAST(0 AS BIT) ");
                    cmdText.Append(" AND WL.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                    cmdText.Append(" order by Name");
                }
                // Reassigning command here does not change what the outer using disposes: that
                // using captured the first command, and this one disposes the second.
                using (command = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
                {
                    if (!AllLocations)
                    {
                        db.AddInParameter(command, "@ProjectID", DbType.Guid, criteria.ProjectId);

                    }
                    // @DefaultWLGroupId and @SearchString appear in both texts, so they are bound
                    // in every case.
                    db.AddInParameter(command, "@DefaultWLGroupId", DbType.Guid, criteria.DefaultWorkLocationGroupId);
                    db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
                    using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                    {
                        while (dr.Read())
                        {
                            Add(new NameValuePair(dr.GetGuid("WorkLocationId"), dr.GetString("Name")));
                        }
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Project-level search that runs a three-step fallback inside one T-SQL batch, so a single
        /// round trip decides the source and returns the rows.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetProjectWorkLocationsByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();
            // The existence test only asks whether the project has any ProjectLocations row. It
            // ignores group, deleted flag and search text, so a project whose linked locations are
            // all outside the group gets an empty list rather than the fallback.
            cmdText.Append("IF EXISTS(SELECT TOP 1 1 FROM ProjectLocations WITH (NOLOCK) WHERE ProjectID = @ProjectId) ");
            cmdText.Append("BEGIN ");
            // TOP (@MaxRecords + 1) reads one row past the requested maximum. With MaxRecords 10,
            // up to 11 rows come back.
            cmdText.Append("    SELECT TOP (@MaxRecords + 1) ");
            cmdText.Append("            L.Name, ");
            cmdText.Append("            L.WorkLocationId ");
            cmdText.Append("    FROM\tProjectLocations PL WITH (NOLOCK) ");
            cmdText.Append("    INNER JOIN WorkLocations L WITH (NOLOCK) ON PL.WorkLocationID = L.WorkLocationID AND PL.ProjectID = @ProjectId ");
            cmdText.Append("    WHERE\tL.Deleted = 0x0 ");
            cmdText.Append("            AND L.WorkLocationGroupId = @WorkLocationGroupId ");
            // @SearchString is the whole LIKE pattern with no % added, so 'Ber' matches only a
            // name equal to it, while 'Ber%' matches names starting with it. ESCAPE '|' makes |%
            // and |_ literal.
            cmdText.Append("            AND L.Name LIKE @SearchString ESCAPE '|' "); 
            // Sorting by name and then by WorkLocationId fixes the order among equal names, so the
            // rows TOP keeps do not vary between calls.
            cmdText.Append("    ORDER BY  L.Name, L.WorkLocationId  ");
            cmdText.Append("END ");
            // Second tier, reached only when the project has no ProjectLocations. It uses the
            // locations of the engagement the project belongs to, with the same existence-only
            // test as the first tier.
            cmdText.Append("ELSE IF EXISTS(SELECT TOP 1 1 FROM Project P WITH (NOLOCK) ");
            cmdText.Append("    INNER JOIN EngagementLocations EL WITH (NOLOCK) ON P.EngagementId = EL.EngagementId AND P.ProjectID = @ProjectId) ");
            cmdText.Append("BEGIN ");
            cmdText.Append("    SELECT TOP (@MaxRecords + 1) ");
            cmdText.Append("            L.Name, ");
            cmdText.Append("            L.WorkLocationId ");
            cmdText.Append("    FROM\tProject P WITH (NOLOCK) ");
            cmdText.Append("    INNER JOIN EngagementLocations EL WITH (NOLOCK) ON P.EngagementId = EL.EngagementId AND P.ProjectID = @ProjectId ");
            cmdText.Append("    INNER JOIN WorkLocations L WITH (NOLOCK) ON EL.WorkLocationID = L.WorkLocationID ");
            cmdText.Append("    WHERE\tL.Deleted = 0x0 ");
            cmdText.Append("            AND L.WorkLocationGroupId = @WorkLocationGroupId ");
            cmdText.Append("            AND L.Name LIKE @SearchString ESCAPE '|' "); 
            cmdText.Append("    ORDER BY  L.Name, L.WorkLocationId  ");
            cmdText.Append("END ");
            // Last tier: neither the project nor its engagement has linked locations, so every
            // non-deleted location of the group is searched.
            cmdText.Append("ELSE ");
            cmdText.Append("BEGIN ");
            cmdText.Append("    SELECT TOP (@MaxRecords + 1) ");
            cmdText.Append("            L.Name, ");
            cmdText.Append("            L.WorkLocationId ");
            cmdText.Append("    FROM\tWorkLocations L WITH (NOLOCK) ");
            cmdText.Append("    WHERE\tL.Deleted = 0x0 ");
            cmdText.Append("            AND L.WorkLocationGroupId = @WorkLocationGroupId ");
            cmdText.Append("            AND L.Name LIKE @SearchString ESCAPE '|' "); 
            cmdText.Append("    ORDER BY  L.Name, L.WorkLocationId  ");
            cmdText.Append("END ");

            // All four parameters are bound once and shared by whichever branch the batch runs;
            // the last branch does not reference @ProjectId.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, criteria.WorkLocationGroupId);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Columns are read by name, so the SELECT order Name, WorkLocationId does
                        // not matter here.
                        Add(new NameValuePair(dr.GetGuid("WorkLocationId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Engagement search with the same TOP, ordering and LIKE rules as the project search, but
        /// with two tiers instead of three.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetEngagementWLByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            // The test only checks for any EngagementLocations row for the engagement, not for
            // rows in the group or matching the search. So those filters can leave the first
            // branch empty without reaching the fallback.
            cmdText.Append("IF EXISTS(SELECT TOP 1 1 FROM EngagementLocations WITH (NOLOCK) WHERE EngagementID = @EngagementId) ");
            cmdText.Append("BEGIN ");
            cmdText.Append("    SELECT TOP (@MaxRecords + 1) ");
            cmdText.Append("            L.Name, ");
            cmdText.Append("            L.WorkLocationId ");
            cmdText.Append("    FROM\tEngagementLocations PL WITH (NOLOCK) ");
            cmdText.Append("    INNER JOIN WorkLocations L WITH (NOLOCK) ON PL.WorkLocationID = L.WorkLocationID AND PL.EngagementID = @EngagementId ");
            cmdText.Append("    WHERE\tL.Deleted = 0x0 ");
            cmdText.Append("            AND L.WorkLocationGroupId = @WorkLocationGroupId ");
            cmdText.Append("            AND L.Name LIKE @SearchString ESCAPE '|' ");
            cmdText.Append("    ORDER BY  L.Name, L.WorkLocationId  ");
            cmdText.Append("END ");
            // Fallback when the engagement has no linked locations at all: every non-deleted
            // location of the group.
            cmdText.Append("ELSE ");
            cmdText.Append("BEGIN ");
            cmdText.Append("    SELECT TOP (@MaxRecords + 1) ");
            cmdText.Append("            L.Name, ");
            cmdText.Append("            L.WorkLocationId ");
            cmdText.Append("    FROM\tWorkLocations L WITH (NOLOCK) ");
            cmdText.Append("    WHERE\tL.Deleted = 0x0 ");
            cmdText.Append("            AND L.WorkLocationGroupId = @WorkLocationGroupId ");
            cmdText.Append("            AND L.Name LIKE @SearchString ESCAPE '|' ");
            cmdText.Append("    ORDER BY  L.Name, L.WorkLocationId  ");
            cmdText.Append("END ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, criteria.WorkLocationGroupId);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("WorkLocationId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Which locations qualify, and how the search text is matched, is decided inside
        /// Ft_getworklocandcodefortime. This method only binds the four parameters and maps the
        /// function's result columns.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetWorkLocationsForTimeByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            cmdText.Append("SELECT  id, ");
            cmdText.Append("        name ");
            cmdText.Append("FROM   Ft_getworklocandcodefortime(@ResourceId,@TaskId,'WL',@WorkLocationGroupId,@SearchString)");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@TaskId", DbType.Guid, criteria.TaskId);
                db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, criteria.WorkLocationGroupId);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The function's columns are named id and name, not the WorkLocationId and
                        // Name read by the other fetches.
                        Add(new NameValuePair(dr.GetGuid("id"), dr.GetString("name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Global search that places a fixed entry before the real locations. It reads
        /// HttpContext.Current, which is null outside an ASP.NET request, so a call from anywhere
        /// else throws a NullReferenceException.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetWorkLocationByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            // Written into the SQL as a quoted literal. UNION converts it to uniqueidentifier to
            // match the real id column, so this must stay a valid GUID string or the query fails.
            string NoWorkLocationID = "00000000-0000-0000-0000-000000000001";
            SqlDatabase db = CPUtilities.CreateDatabase();
            Globalization cp = new Globalization();
            HttpRequest request = System.Web.HttpContext.Current.Request;
            // The Globalization object is set from the request's Accept-Language header before its
            // LangId and CompanyProfile are read below.
            cp.CP_SetLocale(request.ServerVariables["HTTP_ACCEPT_LANGUAGE"]);

            StringBuilder cmdText = new StringBuilder(1000);

            // AppendFormat puts the fixed id, and a 1 only when CompanyProfile is "ITD" (0
            // otherwise), into the text as literals. The row's name comes from
            // dbo.F_GetStringLookup, and its type is 1.
            cmdText.AppendFormat("SELECT '{0}' AS worklocationid, dbo.F_GetStringLookup(@LangId,40483, {1}) AS name, 1 type ", NoWorkLocationID, cp.CompanyProfile == "ITD" ? 1 : 0);
            // UNION removes exact duplicate rows. The type column (1 for the fixed row, 2 for real
            // locations) keeps the fixed row distinct from every real location.
            cmdText.Append("UNION  ");
            cmdText.Append("SELECT   worklocationid, name, type FROM ( ");
            // The inner TOP caps only the real locations at MaxRecords + 1, so the fixed row
            // brings the total to at most MaxRecords + 2. With MaxRecords 5, at most 7 rows are
            // returned.
            cmdText.Append("SELECT   TOP ( @MaxRecords ");
            cmdText.Append("                 + 1 ) wl.worklocationid worklocationid ");
            cmdText.Append("                       ,wl.name name, 2 type ");
            cmdText.Append("FROM     worklocations wl WITH (NOLOCK) ");
            cmdText.Append("         INNER JOIN worklocationgroups wlg WITH (NOLOCK) ");
            cmdText.Append("           ON wlg.worklocationgroupid = wl.worklocationgroupid ");
            // When the passed group id equals @NullId, which holds Guid.Empty as text, the CASE
            // compares wl.worklocationgroupid with itself, so every group passes. Any other id
            // limits rows to that group.
            cmdText.Append("              AND wl.worklocationgroupid = (CASE  ");
            cmdText.Append("                                              WHEN CAST(@WorkLocationGroupId AS VARCHAR(38)) = @NullId ");
            cmdText.Append("                                              THEN wl.worklocationgroupid ");
            cmdText.Append("                                              ELSE @WorkLocationGroupId ");
            cmdText.Append("                                            END) ");
            // Both the group and the location must be non-deleted.
            cmdText.Append("WHERE    wlg.deleted = 0 ");
            cmdText.Append("         AND wl.deleted = 0 ");
            // Matches the search text anywhere in the name, as in the expense search; | escapes
            // wildcard characters.
            cmdText.Append("         AND wl.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
            // This ORDER BY inside the derived table decides which rows TOP keeps; the outer ORDER
            // BY sets the order that is returned.
            cmdText.Append(" ORDER BY wl.name, wl.worklocationid ) T ");
            // Sorting by type first keeps the fixed row at the top, followed by real locations in
            // name order.
            cmdText.Append("ORDER BY type, name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {

                db.AddInParameter(cmd, "@LangId", DbType.String, cp.LangId);
                // Guid.Empty as a string, compared in the CASE above against the group id cast to
                // VARCHAR(38).
                db.AddInParameter(cmd, "@NullId", DbType.String, Guid.Empty.ToString());
                db.AddInParameter(cmd, "@WorkLocationGroupId", DbType.Guid, criteria.WorkLocationGroupId);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The fixed row arrives first and is added like any real location.
                        Add(new NameValuePair(dr.GetGuid("worklocationid"), dr.GetString("name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;

        }

        #endregion

        #region Criteria

        /// <summary>
        /// Criteria for the expense look-up with a caller-supplied flag. Values live in CSLA
        /// registered properties. ReadProperty and LoadProperty access the field store directly,
        /// without authorization or rule checks.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkLocationForExpense : CPCriteriaBase<CriteriaGetWorkLocationForExpense>
        {
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty<Guid>(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Boolean> AllLocationsProperty = RegisterProperty<Boolean>(c => c.AllLocations);
            internal Boolean AllLocations
            {
                get { return ReadProperty<Boolean>(AllLocationsProperty); }
                set { LoadProperty<Boolean>(AllLocationsProperty, value); }
            }

            public static readonly PropertyInfo<Guid> DefaultWorkLocationGroupIdProperty = RegisterProperty<Guid>(c => c.DefaultWorkLocationGroupId);
            internal Guid DefaultWorkLocationGroupId
            {
                get { return ReadProperty<Guid>(DefaultWorkLocationGroupIdProperty); }
                set { LoadProperty<Guid>(DefaultWorkLocationGroupIdProperty, value); }
            }

            internal CriteriaGetWorkLocationForExpense()
            {
            }
            internal  CriteriaGetWorkLocationForExpense(Guid projectId, Boolean AllLocations , Guid DefaultWorkLocationGroupId)
            {
                this.ProjectId = projectId;
                this.AllLocations = AllLocations;
                this.DefaultWorkLocationGroupId = DefaultWorkLocationGroupId;
            }
        }

        /// <summary>
        /// Criteria for the search-based expense look-up. It has no all-locations flag because the
        /// fetch reads that flag from ProjectWorkDefaults.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWLocationsForExpenseBySearch : CPCriteriaBase<CriteriaGetWLocationsForExpenseBySearch>
        {
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty<Guid>(ProjectIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> DefaultWorkLocationGroupIdProperty = RegisterProperty<Guid>(c => c.DefaultWorkLocationGroupId);
            internal Guid DefaultWorkLocationGroupId
            {
                get { return ReadProperty<Guid>(DefaultWorkLocationGroupIdProperty); }
                set { LoadProperty<Guid>(DefaultWorkLocationGroupIdProperty, value); }
            }
            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty<String>(SearchStringProperty); }
                set { LoadProperty<String>(SearchStringProperty, value); }
            }
            internal CriteriaGetWLocationsForExpenseBySearch()
            {
            }
            internal  CriteriaGetWLocationsForExpenseBySearch(Guid projectId,Guid defaultWorkLocationGroupId,String searchString)
            {
                this.ProjectId = projectId;
                DefaultWorkLocationGroupId = defaultWorkLocationGroupId;
                SearchString = searchString;
            }
        }

        /// <summary>
        /// Criteria for the timesheet look-up: a group id and the request whose engagement supplies
        /// the locations.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkLocationForTimesheet : CPCriteriaBase<CriteriaGetWorkLocationForTimesheet>
        {
            public static readonly PropertyInfo<Guid> WorkLocationGroupIDProperty = RegisterProperty<Guid>(c => c.WorkLocationGroupID);
            internal Guid WorkLocationGroupID
            {
                get { return ReadProperty<Guid>(WorkLocationGroupIDProperty); }
                set { LoadProperty<Guid>(WorkLocationGroupIDProperty, value); }
            }
            public static readonly PropertyInfo<Guid> RequestIDProperty = RegisterProperty<Guid>(c => c.RequestID);
            internal Guid RequestID
            {
                get { return ReadProperty<Guid>(RequestIDProperty); }
                set { LoadProperty<Guid>(RequestIDProperty, value); }
            }
            internal CriteriaGetWorkLocationForTimesheet()
            {
            }
            internal  CriteriaGetWorkLocationForTimesheet(Guid worklocationgroupid, Guid requestid)
            {
                this.WorkLocationGroupID = worklocationgroupid;
                this.RequestID = requestid;
            }
        }

        [Serializable]
        protected internal class CriteriaGetProjectWorkLocationsByInputLetter : CPCriteriaBase<CriteriaGetProjectWorkLocationsByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty<Guid>(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkLocationGroupIdProperty = RegisterProperty<Guid>(c => c.WorkLocationGroupId);
            internal Guid WorkLocationGroupId
            {
                get { return ReadProperty<Guid>(WorkLocationGroupIdProperty); }
                set { LoadProperty<Guid>(WorkLocationGroupIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty<String>(SearchStringProperty); }
                set { LoadProperty<String>(SearchStringProperty, value); }
            }

            /// <summary>
            /// A MaxRecords of 0 still lets one row through, since the query asks for TOP (0 + 1).
            /// </summary>
            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return ReadProperty<Int32>(MaxRecordsProperty); }
                set { LoadProperty<Int32>(MaxRecordsProperty, value); }
            }

            internal CriteriaGetProjectWorkLocationsByInputLetter()
            {
            }

            internal CriteriaGetProjectWorkLocationsByInputLetter(Guid projectId, Guid workLocationGroupId, String searchString, int maxRecords)
            {
                ProjectId = projectId;
                WorkLocationGroupId = workLocationGroupId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the engagement search, with the same group, pattern and MaxRecords rules as
        /// the project search.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementWLByInputLetter: CPCriteriaBase<CriteriaGetEngagementWLByInputLetter>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkLocationGroupIdProperty = RegisterProperty<Guid>(c => c.WorkLocationGroupId);
            internal Guid WorkLocationGroupId
            {
                get { return ReadProperty<Guid>(WorkLocationGroupIdProperty); }
                set { LoadProperty<Guid>(WorkLocationGroupIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty<String>(SearchStringProperty); }
                set { LoadProperty<String>(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return ReadProperty<Int32>(MaxRecordsProperty); }
                set { LoadProperty<Int32>(MaxRecordsProperty, value); }
            }

            internal CriteriaGetEngagementWLByInputLetter(Guid engagementId, Guid workLocationGroupId, String searchString, int maxRecords)
            {
                EngagementId = engagementId;
                WorkLocationGroupId = workLocationGroupId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the table-function look-up. It carries no MaxRecords, so the number of rows
        /// returned depends only on the function.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkLocationsForTimeByInputLetter : CPCriteriaBase<CriteriaGetWorkLocationsForTimeByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(c => c.TaskId);
            internal Guid TaskId
            {
                get { return ReadProperty<Guid>(TaskIdProperty); }
                set { LoadProperty<Guid>(TaskIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkLocationGroupIdProperty = RegisterProperty<Guid>(c => c.WorkLocationGroupId);
            internal Guid WorkLocationGroupId
            {
                get { return ReadProperty<Guid>(WorkLocationGroupIdProperty); }
                set { LoadProperty<Guid>(WorkLocationGroupIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty<String>(SearchStringProperty); }
                set { LoadProperty<String>(SearchStringProperty, value); }
            }

            internal CriteriaGetWorkLocationsForTimeByInputLetter()
            {
            }

            internal CriteriaGetWorkLocationsForTimeByInputLetter(Guid resourceId, Guid taskId, Guid workLocationGroupId, String searchString)
            {
                ResourceId = resourceId;
                TaskId = taskId;
                WorkLocationGroupId = workLocationGroupId;
                SearchString = searchString;
            }
        }

        /// <summary>
        /// Criteria for the global search. A WorkLocationGroupId of Guid.Empty removes the group
        /// filter in the fetch, and MaxRecords limits only the real locations, not the fixed first
        /// entry.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkLocationByInputLetter : CPCriteriaBase<CriteriaGetWorkLocationByInputLetter>
        {
            public static readonly PropertyInfo<Guid> WorkLocationGroupIdProperty = RegisterProperty<Guid>(c => c.WorkLocationGroupId);
            internal Guid WorkLocationGroupId
            {
                get { return ReadProperty<Guid>(WorkLocationGroupIdProperty); }
                set { LoadProperty<Guid>(WorkLocationGroupIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty<String>(SearchStringProperty); }
                set { LoadProperty<String>(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return ReadProperty<Int32>(MaxRecordsProperty); }
                set { LoadProperty<Int32>(MaxRecordsProperty, value); }
            }

            internal CriteriaGetWorkLocationByInputLetter()
            {
            }
            internal CriteriaGetWorkLocationByInputLetter(Guid workLocationGroupId, String searchString, int maxRecords)
            {
                WorkLocationGroupId = workLocationGroupId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }

        }

        #endregion
    }
}
