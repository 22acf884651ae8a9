/*
 * Builds read-only lists that pair a work code's Guid with its name. Each list is filled by one
 * SQL query, chosen by the type of criteria object passed to the CSLA data portal. Each public
 * static factory wraps its arguments in a nested criteria class and calls DataPortal.Fetch, which
 * routes to the DataPortal_Fetch overload taking that criteria type. The overload with no argument
 * loads every undeleted work code, and its result is the only one kept in the shared static cache.
 * Every fetch unlocks the list, turns off change events, adds one pair per row in query order,
 * then locks it again. The lists differ only in which work codes each query lets through: by
 * project, request, engagement, category, search text or row limit.
 */
using System;
using System.Collections.Generic;

using System.Text;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Method contains name/value pair of WorkCode Name and WorkCodeId.
    /// </summary>
    [Serializable()]
    public class WorkCodesNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Public Methods

        /// <summary>
        /// Method returns data cached object by calling DataPortal_Fetch for getting all work codes, if not already cached. 
        /// </summary>
        public static WorkCodesNameValueList GetWorkCodes()
        {
            // Looks up the shared list under the work-codes key in the Static cache region; a null
            // result means a miss, which triggers the load below. A hit hands the same instance to
            // every caller, and the fetch has left that instance read-only.
            WorkCodesNameValueList _workcodes = CPCache.MemCache<WorkCodesNameValueList>.CacheGet(CPCache.CacheKeys.WorkCodesNameValueList, CPCache.CacheRegion.Static);

            //If no Cached Object, pull it from the database.
            if (_workcodes == null)
            {
                // Calling Fetch with no criteria routes to the parameterless DataPortal_Fetch,
                // which loads every work code not flagged as deleted, ordered by name.
                _workcodes = Csla.DataPortal.Fetch<WorkCodesNameValueList>();
                // Stores the freshly loaded list uncompressed under the same key and region that
                // were read above, so the next call is served from the cache instead of the
                // database.
                _workcodes.CachePut(CPCache.CacheKeys.WorkCodesNameValueList, CPCache.CacheRegion.Static, compress: false);
            }
            return _workcodes;
        }


        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal for getting work codes for expense.
        /// </summary>
        /// <param name="projectId">project Id</param>
        /// <param name="AllWorkCodes">bool AllWorkCodes</param>
        /// <param name="DefaultWorkCodeCategoryId">Default Expense Work Code Category Id</param>
        /// <returns>WorkCodesNameValueList listobject</returns>
        public static WorkCodesNameValueList GetWorkCodesForExpense(Guid projectId, bool AllWorkCodes, Guid DefaultWorkCodeCategoryId)
        {
            // The criteria type selects the DataPortal_Fetch overload that uses AllWorkCodes to
            // choose between a project-scoped query and a category-wide one. Nothing here is
            // cached, so each call reaches the database.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList> (new CriteriaGetWorkCodesForExpense (projectId, AllWorkCodes, DefaultWorkCodeCategoryId));
        }

        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal for getting work codes for expense.
        /// </summary>
        /// <param name="projectId">project Id</param>
        /// <param name="DefaultWorkCodeCategoryId">Default Expense Work Code Category Id</param>
        /// <param name="searchString"> Search String</param>
        /// <returns>WorkCodesNameValueList listobject</returns>
        public static WorkCodesNameValueList GetWorkCodesForExpense(Guid projectId, Guid DefaultWorkCodeCategoryId, string searchString)
        {
            // Unlike the overload above, this one takes no AllWorkCodes flag; the matching fetch
            // reads it from the project's ProjectWorkDefaults row itself and then keeps only names
            // containing the search string.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList>(new CriteriaGetWCodesForExpenseBySearch(projectId, DefaultWorkCodeCategoryId, searchString));
        }

        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal for getting work codes for timesheet.
        /// </summary>
        /// <param name="requestid">Request Id</param>
        /// <param name="workcodecategoryid">Work Code Category Id</param>
        /// <returns>WorkCodesNameValueList listObject</returns>
        public static WorkCodesNameValueList GetWorkCodesForTimesheet(Guid requestid, Guid workcodecategoryid)
        {
            // Routes to the fetch that reaches work codes through the engagement of the given
            // request, restricted by the category recorded on the engagement link.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList>(new CriteriaGetWorkCodesForTimesheet(requestid,workcodecategoryid));
        }

        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal for getting work codes for engagement fixed fee.
        /// </summary>
        /// <param name="workcodecategoryid">Work Code Category Id</param>
        /// <returns>WorkCodesNameValueList listObject</returns>
        public static WorkCodesNameValueList GetWorkCodesForEngagementFixedFee(Guid workcodecategoryid)
        {
            // Routes to the fetch that filters WorkCodes by category alone; no project, request or
            // engagement takes part.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList>(new CriteriaGetWorkCodesForEngagementFixedFee(workcodecategoryid));
        }

        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal to get workcodes by input letter.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="workCodeCategoryId">Work Code Category Id</param>
        /// <param name="searchString">Text</param>
        /// <param name="maxRecords">Max Records to be fetch (MaxRecords + 1)</param>
        /// <returns></returns>
        public static WorkCodesNameValueList GetProjectWorkCodesByInputLetter(Guid projectId, Guid workCodeCategoryId,
            string searchString, int maxRecords)
        {
            // maxRecords is not a hard cap: the query returns up to maxRecords + 1 rows, so with
            // 20 a caller can get 21 and use the extra row to tell that more names match.
            // searchString goes into LIKE as given, with no wildcards added.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList>(new CriteriaGetProjectWorkCodesByInputLetter(projectId,workCodeCategoryId, searchString, maxRecords));
        }

        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal to get workcodes by input letter.
        /// </summary>
        /// <param name="resourceId">Resource GUID</param>
        /// <param name="taskId">Task GUID</param>
        /// <param name="workCodeCategoryId">Work Code Category Id</param>
        /// <param name="searchString">Work Code Name</param>
        /// <returns></returns>
        public static WorkCodesNameValueList GetWorkCodesForTimeByInputLetter(Guid resourceId, Guid taskId, Guid workCodeCategoryId, string searchString)
        {
            // Routes to the fetch that leaves all filtering to a table-valued database function;
            // no row limit is applied on this path.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList>(new CriteriaGetWorkCodesForTimeByInputLetter(resourceId, taskId, workCodeCategoryId, searchString));
        }

        /// <summary>
        /// Static Factory Method Creating New Instance of WorkCodesNameValueList object and calls datapotal to get workcodes by input letter.
        /// </summary>
        /// <param name="workCodeCategoryId">Work Code Category Id</param>
        /// <param name="searchString">Work Code Name</param>
        /// <param name="maxRecords">Records Limit</param>
        /// <returns></returns>
        public static WorkCodesNameValueList GetWorkCodesByInputLetter(Guid workCodeCategoryId, string searchString,
            int maxRecords)
        {
            // The result starts with an extra option row under a fixed ID, ahead of the matching
            // work codes. Passing Guid.Empty as workCodeCategoryId searches every category. This
            // must be called while an HTTP request is current, because the fetch reads that
            // request's Accept-Language header.
            return Csla.DataPortal.Fetch<WorkCodesNameValueList>(new CriteriaGetWorkCodesByInputLetter(workCodeCategoryId, searchString, maxRecords));
        }
        #endregion

        #region Data Access
        /// <summary>
        ///  Method to retrieve work codes from database and populate in name/value collection.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // Change events are suspended so that each Add below does not notify bound listeners;
            // they are switched back on only after the whole list is filled.
            this.RaiseListChangedEvents = false;
            // The list must be writable for Add to succeed. It is locked again at the end, which
            // keeps the cached instance from being changed by any caller sharing it.
            this.IsReadOnly = false;


            Database db = CPUtilities.CreateDatabase();

            StringBuilder myCommandText = new StringBuilder();
            myCommandText.Append("SELECT WorkCodeId, Name ");
            myCommandText.Append("FROM  WorkCodes WITH (NOLOCK) ");
            // Deleted is a bit column compared with binary zero, which keeps only rows not flagged
            // as deleted.
            myCommandText.Append("WHERE Deleted = 0x0  ");
            // The SQL sort sets the list order, since pairs are added in the order the reader
            // returns rows.
            myCommandText.Append("ORDER BY Name ");

            // The command and the reader are both disposed by their using blocks, even when
            // reading throws.
            using (DbCommand wrappedCommand = CPUtilities.GetSqlStringCommand(db, myCommandText.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(wrappedCommand)))
                {
                    while (reader.Read())
                    {
                        // Each row becomes one name/value pair keyed by WorkCodeId. Columns are
                        // looked up by name, so the SELECT must keep producing WorkCodeId and
                        // Name.
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("WorkCodeId"),
                            reader.GetString("Name")));
                    }
                }
            }

            // Restores the read-only state so callers, including those sharing the cached list,
            // cannot add or remove pairs.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Method to retrieve work codes for timesheet from database and populate in name/value collection.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetWorkCodesForTimesheet criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();

            
            // The capacity is only a starting size for the builder; longer text still works
            // because StringBuilder grows as needed.
            const int MAX_CAPACITY = 380;
            StringBuilder myCommandText = new StringBuilder(MAX_CAPACITY);
            // DISTINCT collapses a work code that the joins produce more than once, so each code
            // appears once in the list.
            myCommandText.Append(" SELECT	DISTINCT WC.WorkCodeId ");
            myCommandText.Append("		, WC.Name ");
            myCommandText.Append(" FROM	WorkCodes WC  WITH (NOLOCK) ");
            // Work codes reach a request only through its engagement: Request supplies
            // EngagementId, and EngagementWorkCodes lists the codes linked to that engagement.
            myCommandText.Append("		INNER JOIN EngagementWorkCodes EWC  WITH (NOLOCK) ON WC.WorkCodeId = EWC.WorkCodeId ");
            myCommandText.Append("		INNER JOIN Request R  WITH (NOLOCK) ON EWC.EngagementId  = R.EngagementId ");
            myCommandText.Append(" WHERE  R.RequestId = @RequestID ");
            myCommandText.Append("		AND WC.Deleted = 0x0 ");
            // The category filter is on the engagement link (EWC), not on the WorkCodes row
            // itself, so a code counts by the category under which it was linked to the
            // engagement.
            myCommandText.Append("		AND EWC.WorkCodeCategoryId = @WorkCodeCategoryID ");
            myCommandText.Append(" ORDER BY WC.Name ");

            using (DbCommand wrappedCommand = CPUtilities.GetSqlStringCommand(db, myCommandText.ToString()))
            {
                // Parameters are matched by name, so adding @WorkCodeCategoryID before @RequestID
                // does not depend on their order in the SQL text.
                db.AddInParameter(wrappedCommand, "@WorkCodeCategoryID", DbType.Guid, criteria.WorkCodeCategoryID);
                db.AddInParameter(wrappedCommand, "@RequestID", DbType.Guid, criteria.RequestID);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(wrappedCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("WorkCodeId"),
                        reader.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads every undeleted work code whose own WorkCodeCategoryId equals the criteria's
        /// category, sorted by name. No engagement or request takes part, so the same category
        /// always yields the same list.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetWorkCodesForEngagementFixedFee criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            
            const int MAX_CAPACITY = 380;
            StringBuilder myCommandText = new StringBuilder(MAX_CAPACITY);
            // With only WorkCodes in FROM, DISTINCT can merge only rows that share both WorkCodeId
            // and Name.
            myCommandText.Append(" SELECT	DISTINCT WC.WorkCodeId ");
            myCommandText.Append("		, WC.Name ");
            myCommandText.Append(" FROM	WorkCodes WC  WITH (NOLOCK) ");
            myCommandText.Append(" WHERE  WC.Deleted = 0x0 ");
            myCommandText.Append("		AND WC.WorkCodeCategoryId = @WorkCodeCategoryID ");
            myCommandText.Append(" ORDER BY WC.Name ");

            using (DbCommand wrappedCommand = CPUtilities.GetSqlStringCommand(db, myCommandText.ToString()))
            {
                // The single parameter is the category; there is no project or request filter in
                // this query.
                db.AddInParameter(wrappedCommand, "@WorkCodeCategoryID", DbType.Guid, criteria.WorkCodeCategoryID);                

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(wrappedCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("WorkCodeId"),
                        reader.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Method to retrieve  work codes for expense from database and populate it in name/value collection.
        /// </summary>
        protected void DataPortal_Fetch(WorkCodesNameValueList.CriteriaGetWorkCodesForExpense criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            Database db = CPUtilities.CreateDatabase();

            StringBuilder myCommandText = new StringBuilder();
            // AllWorkCodes false limits the result to codes assigned to the project through
            // ProjectWorkCodes. True returns every undeleted code in the default category
            // regardless of project. Both branches also drop codes whose category is flagged as
            // deleted.
            if (criteria.AllWorkCodes==false)
            {
                myCommandText.Append("SELECT WC.WorkCodeId, WC.Name ");
                myCommandText.Append("FROM ProjectWorkCodes PWC  WITH (NOLOCK) ");
                myCommandText.Append("INNER JOIN WorkCodes WC  WITH (NOLOCK)  ON PWC.WorkCodeId= WC.WorkCodeId ");
                // The category match sits in the inner join's ON clause, which filters rows the
                // same way a WHERE condition would for an inner join.
                myCommandText.Append("Inner Join WorkCodeCategories WCC  WITH (NOLOCK)  ON WC.WorkCodeCategoryId=WCC.WorkCodeCategoryId AND ");
                myCommandText.Append("WCC.WorkCodeCategoryId=@DefaultWCategoryId ");
                // CAST(0 AS BIT) compares the Deleted bits with false.
                myCommandText.Append("WHERE WCC.Deleted = CAST(0 AS BIT) AND WC.Deleted = CAST(0 AS BIT) AND PWC.ProjectId = @ProjectId ORDER BY Name");
            }
            else
            {
                myCommandText.Append("SELECT WC.WorkCodeId, WC.Name ");
                myCommandText.Append("FROM WorkCodeCategories WCC  WITH (NOLOCK) ");
                myCommandText.Append("INNER JOIN WorkCodes WC  WITH (NOLOCK)  ON WC.WorkCodeCategoryId= WCC.WorkCodeCategoryId AND ");
                myCommandText.Append("WCC.WorkCodeCategoryId=@DefaultWCategoryId ");
                myCommandText.Append("WHERE WCC.Deleted = CAST(0 AS BIT) AND WC.Deleted = CAST(0 AS BIT) ORDER BY Name");
            }

            using (DbCommand wrappedCommand = CPUtilities.GetSqlStringCommand(db, myCommandText.ToString()))
            {
                // @DefaultWCategoryId appears in both query texts, so it is always added.
                db.AddInParameter(wrappedCommand, "@DefaultWCategoryId", DbType.Guid, criteria.DefaultWorkCodeCategoryId);
                // @ProjectID is added only when the project-scoped text is in use, because only
                // that text refers to it.
                if (criteria.AllWorkCodes==false)
                {
                    db.AddInParameter(wrappedCommand, "@ProjectID", DbType.Guid, criteria.ProjectId);
                }

                // Rows arrive already sorted by Name, and each is added as one pair.
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(wrappedCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("WorkCodeId"),
                            reader.GetString("Name")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Method to retrieve work codes using search string and projectid from database and populate in name/value collection.
        /// </summary>
        /// <param name="criteria"></param>	
        protected void DataPortal_Fetch (CriteriaGetWCodesForExpenseBySearch  criteria)
        {
            this.RaiseListChangedEvents=false;
            this.IsReadOnly=false;

            // Defaults to the project-scoped query: if the project has no ProjectWorkDefaults row,
            // Read returns false and the flag stays false.
            Boolean blnIsAllWorkCodes=false;

            Database  dbCmd = CPUtilities.CreateDatabase();
            DbCommand  sqlCmd;
            StringBuilder  strCommand =new StringBuilder ();
            
            // This first round trip reads the project's AllWorkCodes setting. That setting plays
            // the role the caller-supplied flag plays in the expense fetch above.
            strCommand.Append ("SELECT AllWorkCodes from ProjectWorkDefaults WITH (NOLOCK) WHERE ProjectId = @ProjectId") ;

            using (sqlCmd = CPUtilities.GetSqlStringCommand(dbCmd, strCommand.ToString()))
            {

                dbCmd.AddInParameter(sqlCmd, "@ProjectId", DbType.Guid , criteria.ProjectId);

                using (CPSafeDataReader dr = new CPSafeDataReader(dbCmd.ExecuteReader(sqlCmd)))
                {
                    // Only the first row is read; if several rows matched the project, the rest
                    // would be ignored.
                    if (dr.Read())
                    {
                        blnIsAllWorkCodes = dr.GetBoolean("AllWorkCodes");
                    }
                }
            }

            // The builder is reused for the second query. Clear empties the text so that the
            // settings query is not left in front of it.
            strCommand.Clear();
            if (blnIsAllWorkCodes == false)
            {
                strCommand.Append("SELECT WC.WorkCodeId, WC.Name ");
                strCommand.Append("FROM ProjectWorkCodes PWC  WITH (NOLOCK) ");
                strCommand.Append("INNER JOIN WorkCodes WC  WITH (NOLOCK)  ON PWC.WorkCodeId= WC.WorkCodeId ");
                strCommand.Append("Inner Join WorkCodeCategories WCC  WITH (NOLOCK)  ON WC.WorkCodeCategoryId=WCC.WorkCodeCategoryId AND ");
                strCommand.Append("WCC.WorkCodeCategoryId=@DefaultWCategoryId ");
                strCommand.Append("WHERE WCC.Deleted = CAST(0 AS BIT) AND WC.Deleted = CAST(0 AS BIT) AND PWC.ProjectId = @ProjectId ");
                // The search string is wrapped in % on both sides, so it matches anywhere in the
                // name: "tra" finds both "Travel" and "Contract". With ESCAPE '|', a literal % or
                // _ must be prefixed with | by the caller.
                strCommand.Append(" AND WC.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                strCommand.Append(" ORDER BY Name");
            }
            else
            {
                strCommand.Append("SELECT WC.WorkCodeId, WC.Name ");
                strCommand.Append("FROM WorkCodeCategories WCC  WITH (NOLOCK) ");
                strCommand.Append("INNER JOIN WorkCodes WC  WITH (NOLOCK)  ON WC.WorkCodeCategoryId= WCC.WorkCodeCategoryId AND ");
                strCommand.Append("WCC.WorkCodeCategoryId=@DefaultWCategoryId ");
                strCommand.Append("WHERE WCC.Deleted = CAST(0 AS BIT) AND WC.Deleted = CAST(0 AS BIT) ");
                strCommand.Append(" AND WC.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                strCommand.Append(" ORDER BY Name");
            }

            // The second command is created after the first has been disposed, so only one command
            // and one reader are open at a time.
            using (sqlCmd = CPUtilities.GetSqlStringCommand(dbCmd, strCommand.ToString()))
            {

                dbCmd.AddInParameter(sqlCmd, "@DefaultWCategoryId", System.Data.DbType.Guid , criteria.DefaultWorkCodeCategoryId);
                // As in the expense fetch, @ProjectID is bound only for the project-scoped text
                // that uses it.
                if (blnIsAllWorkCodes == false)
                {
                    dbCmd.AddInParameter(sqlCmd, "@ProjectID", System.Data.DbType.Guid , criteria.ProjectId);
                }
                // @SearchString is used by both branches, so it is always added.
                dbCmd.AddInParameter(sqlCmd, "@SearchString", System.Data.DbType.String , criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(dbCmd.ExecuteReader(sqlCmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(dr.GetGuid("WorkCodeId"),
                        dr.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly=true;
            this.RaiseListChangedEvents=true;
        }

        /// <summary>
        /// Method to retrieve rows satisfying the various search criteria (used by AutoComplete fields)
        /// </summary>
        /// <param name="criteria">A criteria holding the various search criteria</param>
        protected void DataPortal_Fetch(CriteriaGetProjectWorkCodesByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            Database dbCmd = CPUtilities.CreateDatabase();
            
            StringBuilder strCommand = new StringBuilder();

            // Picks one of three sources in order: the project's own ProjectWorkCodes if any
            // exist, else the codes linked to the project's engagement, else every code in the
            // category. The EXISTS checks ignore category and search text, so a project with own
            // codes, none of which match, gets an empty list instead of falling through.
            strCommand.Append("IF EXISTS(SELECT TOP 1 1 FROM ProjectWorkCodes WITH (NOLOCK) WHERE ProjectID = @ProjectId) ");
            strCommand.Append("BEGIN ");
            // TOP (@MaxRecords + 1) returns one row past the limit: with MaxRecords 10, at most 11
            // rows come back, and the 11th shows that more names match. A MaxRecords of -1 yields
            // no rows, and anything lower makes SQL Server reject the TOP value.
            strCommand.Append("    SELECT TOP (@MaxRecords + 1) ");
            strCommand.Append("            L.Name, ");
            strCommand.Append("            L.WorkCodeId ");
            strCommand.Append("    FROM	ProjectWorkCodes PL WITH (NOLOCK) ");
            strCommand.Append("    INNER JOIN WorkCodes L WITH (NOLOCK) ON PL.WorkCodeId = L.WorkCodeId AND PL.ProjectID = @ProjectId ");
            strCommand.Append("    WHERE	L.Deleted = 0x0 ");
            strCommand.Append("            AND L.WorkCodeCategoryId = @WorkCodeCategoryId ");
            // LIKE uses @SearchString as supplied, with no added %, so the caller chooses prefix
            // or substring matching, for example "ab%" for names starting with ab. | escapes a
            // literal wildcard.
            strCommand.Append("            AND L.Name LIKE @SearchString ESCAPE '|' ");
            // Adding WorkCodeId after Name gives a fixed order among equal names, so which rows
            // TOP keeps does not vary between calls.
            strCommand.Append("    ORDER BY  L.Name, L.WorkCodeId  ");
            strCommand.Append("END ");
            strCommand.Append("ELSE IF EXISTS(SELECT TOP 1 1 FROM Project P WITH (NOLOCK) ");
            strCommand.Append("    INNER JOIN EngagementWorkCodes EL WITH (NOLOCK) ON P.EngagementId = EL.EngagementId AND P.ProjectID = @ProjectId) ");
            strCommand.Append("BEGIN ");
            strCommand.Append("    SELECT TOP (@MaxRecords + 1) ");
            strCommand.Append("            L.Name, ");
            strCommand.Append("            L.WorkCodeId ");
            strCommand.Append("    FROM	Project P WITH (NOLOCK) ");
            strCommand.Append("    INNER JOIN EngagementWorkCodes EL WITH (NOLOCK) ON P.EngagementId = EL.EngagementId AND P.ProjectID = @ProjectId ");
            strCommand.Append("    INNER JOIN WorkCodes L WITH (NOLOCK) ON EL.WorkCodeId = L.WorkCodeId ");
            strCommand.Append("    WHERE	L.Deleted = 0x0 ");
            strCommand.Append("            AND L.WorkCodeCategoryId = @WorkCodeCategoryId ");
            strCommand.Append("            AND L.Name LIKE @SearchString ESCAPE '|' ");
            strCommand.Append("    ORDER BY  L.Name, L.WorkCodeId  ");
            strCommand.Append("END ");
            strCommand.Append("ELSE ");
            strCommand.Append("BEGIN ");
            strCommand.Append("    SELECT TOP (@MaxRecords + 1) ");
            strCommand.Append("            L.Name, ");
            strCommand.Append("            L.WorkCodeId ");
            strCommand.Append("    FROM	WorkCodes L WITH (NOLOCK) ");
            strCommand.Append("    WHERE	L.Deleted = 0x0 ");
            strCommand.Append("            AND L.WorkCodeCategoryId = @WorkCodeCategoryId ");
            strCommand.Append("            AND L.Name LIKE @SearchString ESCAPE '|' ");
            strCommand.Append("    ORDER BY  L.Name, L.WorkCodeId  ");
            strCommand.Append("END ");

            using (DbCommand sqlCmd = CPUtilities.GetSqlStringCommand(dbCmd, strCommand.ToString()))
            {
                // All four parameters are added once and shared by whichever branch the batch
                // runs. @ProjectId is needed even when the ELSE branch runs, because both EXISTS
                // checks use it.
                dbCmd.AddInParameter(sqlCmd, "@ProjectId", DbType.Guid , criteria.ProjectId);
                dbCmd.AddInParameter(sqlCmd, "@WorkCodeCategoryId", DbType.Guid , criteria.WorkCodeCategoryId);
                dbCmd.AddInParameter(sqlCmd, "@MaxRecords", DbType.Int32 , criteria.MaxRecords);
                dbCmd.AddInParameter(sqlCmd, "@SearchString", DbType.String , criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(dbCmd.ExecuteReader(sqlCmd)))
                {
                    while (dr.Read())
                    {
                        // Columns are read by name, so Name coming before WorkCodeId in these
                        // SELECTs does not matter.
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(dr.GetGuid("WorkCodeId"),
                            dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Method to retrieve rows satisfying the various search criteria (used by AutoComplete fields)
        /// </summary>
        /// <param name="criteria">A criteria holding the various search criteria</param>
        protected void DataPortal_Fetch (CriteriaGetWorkCodesForTimeByInputLetter criteria)
        {
            RaiseListChangedEvents=false;
            IsReadOnly=false;

            Database  dbCmd = CPUtilities.CreateDatabase();
            DbCommand  sqlCmd;			
            
            StringBuilder  strCommand =new StringBuilder();

            // All filtering happens inside the table-valued function, which receives the resource,
            // the task, the literal 'WC', the category and the search text. The C# side only reads
            // its id and name columns.
            strCommand.Append ("SELECT  id, ");
            strCommand.Append ("        name ");
            strCommand.Append ("FROM   Ft_getworklocandcodefortime(@ResourceId,@TaskId,'WC',@WorkCodeCategoryId,@SearchString)");

            using (sqlCmd = CPUtilities.GetSqlStringCommand(dbCmd, strCommand.ToString()))
            {
                dbCmd.AddInParameter(sqlCmd,"@ResourceId", DbType.Guid ,criteria.ResourceId);
                dbCmd.AddInParameter(sqlCmd,"@TaskId", DbType.Guid ,criteria.TaskId);
                dbCmd.AddInParameter(sqlCmd,"@WorkCodeCategoryId", DbType.Guid ,criteria.WorkCodeCategoryId);
                dbCmd.AddInParameter(sqlCmd,"@SearchString", DbType.String ,criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(dbCmd.ExecuteReader(sqlCmd)))
                {
                    while(dr.Read ())
                    {
                        // The columns here are id and name rather than WorkCodeId and Name, so
                        // these lookups must follow any change to the function's output columns.
                        this.Add (new CPNameValueListBase<Guid, string>.NameValuePair (dr.GetGuid ("id"),
                            dr.GetString("name")));
                    }
                }
            }
            IsReadOnly=true;
            RaiseListChangedEvents=true;
        }

        /// <summary>
        /// Method to retrieve rows satisfying the various search criteria (used by AutoComplete fields)
        /// </summary>
        /// <param name="criteria">A criteria holding the various search criteria</param>
        protected void DataPortal_Fetch(CriteriaGetWorkCodesByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            // The ID to use to insert the Work Code Category option to the N/V List.
            String WorkCodeCategoryOptionID = "00000000-0000-0000-0000-000000000001";

            Database dbCmd = CPUtilities.CreateDatabase();
            // CP_SetLocale is called with the request's Accept-Language header before LangId and
            // CompanyProfile are read below for the option row.
            Albezo.CommonServices.Globalization objBase = new Albezo.CommonServices.Globalization();
            // HttpContext.Current must be set, so this fetch works only while an ASP.NET request
            // is being served.
            System.Web.HttpRequest request = System.Web.HttpContext.Current.Request;
            objBase.CP_SetLocale(request.ServerVariables["HTTP_ACCEPT_LANGUAGE"]);

            // As in the other fetches, the capacity is only a starting size for the builder.
            const int MAX_CAPACITY = 1000;
            StringBuilder strCommand = new StringBuilder(MAX_CAPACITY);

            // The first SELECT yields a single option row: the fixed ID, a name from
            // F_GetStringLookup using @LangId and a flag that is 1 only when CompanyProfile is
            // "ITD", and type 1. Both values placed by AppendFormat come from this method, not
            // from the criteria.
            strCommand.AppendFormat("SELECT '{0}' AS workcodeid, " +
                "dbo.F_GetStringLookup(@LangId,40483, {1}) AS name, 1 type ", WorkCodeCategoryOptionID,
                (objBase.CompanyProfile == "ITD" ? 1 : 0));
            // UNION merges the option row with the matching work codes and removes duplicate rows.
            // The final ORDER BY type, name puts the type 1 option first, then the work codes by
            // name. The list can therefore hold up to MaxRecords + 2 pairs.
            strCommand.Append("UNION  ");
            strCommand.Append("SELECT   workcodeid, name, type FROM ( ");
            // The limit is applied inside the derived table T, whose own ORDER BY wc.name,
            // wc.workcodeid decides which codes are kept before the outer sort.
            strCommand.Append("SELECT   TOP ( @MaxRecords ");
            strCommand.Append("                 + 1 ) wc.workcodeid workcodeid ");
            strCommand.Append("                       ,wc.name name, 2 type ");
            strCommand.Append("FROM     workcodecategories wcc WITH (NOLOCK) ");
            strCommand.Append("         INNER JOIN workcodes wc WITH (NOLOCK) ");
            strCommand.Append("           ON wcc.workcodecategoryid = wc.workcodecategoryid ");
            // When @WorkCodeCategoryId, cast to text, equals @NullId, the CASE yields each row's
            // own category, so every category passes. Otherwise only the given category matches.
            strCommand.Append("              AND wc.workcodecategoryid = (CASE  ");
            strCommand.Append("                                             WHEN CAST(@WorkCodeCategoryId AS VARCHAR(38)) = @NullId ");
            strCommand.Append("                                             THEN wc.workcodecategoryid ");
            strCommand.Append("                                             ELSE @WorkCodeCategoryId ");
            strCommand.Append("                                           END) ");
            strCommand.Append("WHERE    wcc.deleted = 0 ");
            strCommand.Append("         AND wc.deleted = 0 ");
            // The search text is wrapped in % on both sides, so it matches anywhere in the name; |
            // escapes a literal wildcard.
            strCommand.Append("         AND wc.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
            strCommand.Append(" ORDER BY wc.name, wc.workcodeid ) T ");
            strCommand.Append("ORDER BY type, name");

            using (DbCommand sqlCmd = CPUtilities.GetSqlStringCommand(dbCmd, strCommand.ToString()))
            {

                // LangId is passed as a string through Convert.ToString, whatever its declared
                // type.
                dbCmd.AddInParameter(sqlCmd, "@LangId", DbType.String, Convert.ToString((object)objBase.LangId));
                // @NullId carries Guid.Empty as text, for the CASE comparison that turns the
                // category filter off.
                dbCmd.AddInParameter(sqlCmd, "@NullId", DbType.String, Guid.Empty.ToString());
                dbCmd.AddInParameter(sqlCmd, "@WorkCodeCategoryId", DbType.Guid, criteria.WorkCodeCategoryId);
                dbCmd.AddInParameter(sqlCmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dbCmd.AddInParameter(sqlCmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(dbCmd.ExecuteReader(sqlCmd)))
                {
                    while (dr.Read())
                    {
                        // The option row's text ID can be read as a Guid because, in the UNION, it
                        // takes on the uniqueidentifier type of the workcodeid column.
                        this.Add(new CPNameValueListBase<Guid, string>.NameValuePair(dr.GetGuid("WorkCodeId"),
                            dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Private Class

        /// <summary>
        /// Private class to hold criteria values for Search work codes for expense.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkCodesForExpense : CPCriteriaBase<CriteriaGetWorkCodesForExpense>
        {
            /// <summary>
            /// Each property is registered with CSLA, so its value lives in the managed field store
            /// and travels with the criteria when the data portal serializes it. ReadProperty and
            /// LoadProperty access that store directly.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Boolean> AllWorkCodesProperty = RegisterProperty<Boolean>(c => c.AllWorkCodes);
            internal Boolean AllWorkCodes
            {
                get { return ReadProperty(AllWorkCodesProperty); }
                set { LoadProperty(AllWorkCodesProperty, value); }
            }

            public static readonly PropertyInfo<Guid> DefaultWorkCodeCategoryIdProperty = RegisterProperty<Guid>(c => c.DefaultWorkCodeCategoryId);
            internal Guid DefaultWorkCodeCategoryId
            {
                get { return ReadProperty(DefaultWorkCodeCategoryIdProperty); }
                set { LoadProperty(DefaultWorkCodeCategoryIdProperty, value); }
            }

            /// <summary>
            /// The parameterless constructor leaves every property at its default (Guid.Empty,
            /// false); the factory methods use the full constructor below.
            /// </summary>
            internal CriteriaGetWorkCodesForExpense()
            { /* require use of factory method */ }

            /// <summary>
            /// The parameters share the names of the properties, so this. is what makes each
            /// assignment reach the property. Without it, AllWorkCodes would be assigned to itself
            /// and the property would stay false.
            /// </summary>
            internal CriteriaGetWorkCodesForExpense(Guid projectId, Boolean AllWorkCodes, Guid DefaultWorkCodeCategoryId)
            {
                ProjectId = projectId;
                this.AllWorkCodes = AllWorkCodes;
                this.DefaultWorkCodeCategoryId = DefaultWorkCodeCategoryId;
            }
        }
        /// <summary>
        /// Private class to hold criteria values for searching work codes for expense using search string and list objects.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWCodesForExpenseBySearch : CPCriteriaBase<CriteriaGetWCodesForExpenseBySearch>
        {
            /// <summary>
            /// Carries the project whose ProjectWorkDefaults row decides between the project-scoped
            /// query and the category-wide one.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> DefaultWorkCodeCategoryIdProperty = RegisterProperty<Guid>(c => c.DefaultWorkCodeCategoryId);
            internal Guid DefaultWorkCodeCategoryId
            {
                get { return ReadProperty(DefaultWorkCodeCategoryIdProperty); }
                set { LoadProperty(DefaultWorkCodeCategoryIdProperty, value); }
            }

            /// <summary>
            /// Stored unchanged; the fetch wraps it in % on both sides.
            /// </summary>
            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal CriteriaGetWCodesForExpenseBySearch()
            { /* require use of factory method */ }

            internal CriteriaGetWCodesForExpenseBySearch(Guid projectId, Guid defaultWorkCodeCategoryId, String searchString)
            {
                ProjectId = projectId;
                DefaultWorkCodeCategoryId = defaultWorkCodeCategoryId;
                SearchString = searchString;
            }


        }

        /// <summary>
        /// Private class to hold criteria values for search work codes for timesheet.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkCodesForTimesheet : CPCriteriaBase<CriteriaGetWorkCodesForTimesheet>
        {
            /// <summary>
            /// RequestID leads to the engagement whose linked work codes the timesheet fetch lists.
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestIDProperty = RegisterProperty<Guid>(c => c.RequestID);
            internal Guid RequestID
            {
                get { return ReadProperty(RequestIDProperty); }
                set { LoadProperty(RequestIDProperty, value); }
            }

            /// <summary>
            /// Matched against EngagementWorkCodes.WorkCodeCategoryId, not against the work code's
            /// own category.
            /// </summary>
            public static readonly PropertyInfo<Guid> WorkCodeCategoryIDProperty = RegisterProperty<Guid>(c => c.WorkCodeCategoryID);
            internal Guid WorkCodeCategoryID
            {
                get { return ReadProperty(WorkCodeCategoryIDProperty); }
                set { LoadProperty(WorkCodeCategoryIDProperty, value); }
            }


            internal CriteriaGetWorkCodesForTimesheet()
            { /* require use of factory method */ }

            internal CriteriaGetWorkCodesForTimesheet(Guid requestid, Guid workcodecategoryid)
            {
                RequestID = requestid;
                WorkCodeCategoryID = workcodecategoryid;
            }
        }

        /// <summary>
        /// Holds only the category for the fixed-fee fetch, which compares it with
        /// WorkCodes.WorkCodeCategoryId.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkCodesForEngagementFixedFee : CPCriteriaBase<CriteriaGetWorkCodesForEngagementFixedFee>
        {
            public static readonly PropertyInfo<Guid> WorkCodeCategoryIDProperty = RegisterProperty<Guid>(c => c.WorkCodeCategoryID);
            internal Guid WorkCodeCategoryID
            {
                get { return ReadProperty(WorkCodeCategoryIDProperty); }
                set { LoadProperty(WorkCodeCategoryIDProperty, value); }
            }


            internal CriteriaGetWorkCodesForEngagementFixedFee()
            { /* require use of factory method */ }

            internal CriteriaGetWorkCodesForEngagementFixedFee(Guid workcodecategoryid)
            {
                WorkCodeCategoryID = workcodecategoryid;
            }
        }

        /// <summary>
        /// Private class to hold criteria values for  search work codes using inputletter.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetProjectWorkCodesByInputLetter : CPCriteriaBase<CriteriaGetProjectWorkCodesByInputLetter>
        {

            /// <summary>
            /// ProjectId drives both EXISTS checks that choose among project, engagement and
            /// category-wide sources.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkCodeCategoryIdProperty = RegisterProperty<Guid>(c => c.WorkCodeCategoryId);
            internal Guid WorkCodeCategoryId
            {
                get { return ReadProperty(WorkCodeCategoryIdProperty); }
                set { LoadProperty(WorkCodeCategoryIdProperty, value); }
            }

            /// <summary>
            /// Used as the whole LIKE pattern, so it must already contain any % or _ wildcards.
            /// </summary>
            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }


            /// <summary>
            /// The query returns up to MaxRecords + 1 rows.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetProjectWorkCodesByInputLetter()
            { /* require use of factory method */ }

            internal CriteriaGetProjectWorkCodesByInputLetter(Guid projectId, Guid workCodeCategoryId, string searchString, int maxRecords)
            {
                ProjectId = projectId;
                WorkCodeCategoryId = workCodeCategoryId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }

        }

        /// <summary>
        /// Private class to hold criteria values for search work codes using inputletter.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkCodesForTimeByInputLetter : CPCriteriaBase<CriteriaGetWorkCodesForTimeByInputLetter>
        {
            /// <summary>
            /// All four values are passed straight to the table-valued function in the
            /// time-by-letter fetch.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(c => c.TaskId);
            internal Guid TaskId
            {
                get { return ReadProperty(TaskIdProperty); }
                set { LoadProperty(TaskIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkCodeCategoryIdProperty = RegisterProperty<Guid>(c => c.WorkCodeCategoryId);
            internal Guid WorkCodeCategoryId
            {
                get { return ReadProperty(WorkCodeCategoryIdProperty); }
                set { LoadProperty(WorkCodeCategoryIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            internal CriteriaGetWorkCodesForTimeByInputLetter()
            { /* require use of factory method */ }

            internal CriteriaGetWorkCodesForTimeByInputLetter(Guid resourceId, Guid taskId, Guid workCodeCategoryId, string searchString)
            {
                ResourceId = resourceId;
                TaskId = taskId;
                WorkCodeCategoryId = workCodeCategoryId;
                SearchString = searchString;
            }
        }

        /// <summary>
        /// Private class to hold criteria values for search work codes using inputletter.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetWorkCodesByInputLetter : CPCriteriaBase<CriteriaGetWorkCodesByInputLetter>
        {
            public static readonly PropertyInfo<Guid> WorkCodeCategoryIdProperty = RegisterProperty<Guid>(c => c.WorkCodeCategoryId);
            internal Guid WorkCodeCategoryId
            {
                get { return ReadProperty(WorkCodeCategoryIdProperty); }
                set { LoadProperty(WorkCodeCategoryIdProperty, value); }
            }

            /// <summary>
            /// Wrapped in % by the query, so it matches anywhere in the name.
            /// </summary>
            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Limits only the work-code rows; the option row comes on top, giving up to MaxRecords
            /// + 2 pairs.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetWorkCodesByInputLetter()
            { /* require use of factory method */ }

            internal CriteriaGetWorkCodesByInputLetter(Guid workCodeCategoryId, string searchString, int maxRecords)
            {
                WorkCodeCategoryId = workCodeCategoryId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        #endregion
    }
}
