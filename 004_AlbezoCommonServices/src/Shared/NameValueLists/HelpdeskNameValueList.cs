/*
 * Loads read-only lists of help desk id and description pairs from SQL Server through CSLA data
 * portal fetches. Each of the three static factories picks one fetch overload by the criteria it
 * passes. With no criteria, all non-deleted help desks are read and the list is kept in a
 * persistent memory cache region. CriteriaGetHelpdesks drives a stored procedure filtered by
 * resource and engagement. CriteriaGetHelpDesksByInputLetter runs a parameterized LIKE search
 * capped by a record count. Every fetch unlocks the list and mutes change events while rows are
 * added, then locks it again and restores events.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Serializable so the list and its nested criteria can be carried across the CSLA data portal.
    /// </summary>
    [Serializable()]
    public class HelpdeskNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Business Methods

        #endregion

        #region Criteria

        /// <summary>
        /// Carries the resource id and engagement id into the stored-procedure fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetHelpdesks : CPCriteriaBase<CriteriaGetHelpdesks>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return this.ReadProperty(ResourceIdProperty); }
                set { this.LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> EngagementIdProperty = RegisterProperty<string>(c => c.EngagementId);
            internal string EngagementId
            {
                get { return this.ReadProperty(EngagementIdProperty); }
                set { this.LoadProperty(EngagementIdProperty, value); }
            }

            internal CriteriaGetHelpdesks()
            {
                // MobileFormatter requires parameterless constructor
            }

            internal CriteriaGetHelpdesks(Guid resourceId, string engagementId)
            {
                this.ResourceId = resourceId;
                this.EngagementId = engagementId;
            }
        }

        /// <summary>
        /// Carries the resource id, LIKE pattern and row cap into the search fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetHelpDesksByInputLetter : CPCriteriaBase<CriteriaGetHelpDesksByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return this.ReadProperty(ResourceIdProperty); }
                set { this.LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return this.ReadProperty(SearchStringProperty); }
                set { this.LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// The query asks for one row more than this value, so the list can hold MaxRecords + 1
            /// items; for example, 10 yields at most 11.
            /// </summary>
            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return this.ReadProperty(MaxRecordsProperty); }
                set { this.LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetHelpDesksByInputLetter()
            {
                // MobileFormatter requires parameterless constructor
            }

            internal CriteriaGetHelpDesksByInputLetter(Guid resourceId, string searchString, int maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// On the first call the list is fetched and stored under CacheKeys.HelpdeskNameValueList,
        /// and later calls return the cached instance for as long as the cache holds it. The
        /// contents are not filtered by resource or engagement.
        /// </summary>
        public static HelpdeskNameValueList GetEngagementHelpdesks()
        {
            HelpdeskNameValueList preliminaryResult = MemCache<HelpdeskNameValueList>.CacheGet(CacheKeys.HelpdeskNameValueList, CacheRegion.Persistent);

            if (preliminaryResult == null)
            {
                preliminaryResult = DataPortal.Fetch<HelpdeskNameValueList>();
                MemCacheExtension.CachePut(preliminaryResult, CacheKeys.HelpdeskNameValueList, CacheRegion.Persistent);
            }

            return preliminaryResult;
        }

        /// <summary>
        /// Not cached, so each call queries the database again.
        /// </summary>
        public static HelpdeskNameValueList GetHelpdesks(Guid resourceId, string engagementId)
        {
            return DataPortal.Fetch<HelpdeskNameValueList>(new CriteriaGetHelpdesks(resourceId, engagementId));
        }

        /// <summary>
        /// searchString goes straight into a LIKE clause that uses '|' as its escape character. The
        /// caller must therefore supply wildcards itself and write a literal % or _ as |% or |_;
        /// for example, "ab%" matches descriptions that start with "ab". The call is not cached.
        /// </summary>
        public static HelpdeskNameValueList GetHelpDesksByInputLetter(Guid resourceId, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<HelpdeskNameValueList>(new CriteriaGetHelpDesksByInputLetter(resourceId, searchString, maxRecords));
        }

        #endregion

        #region Data Access

        protected void DataPortal_Fetch()
        {
            // The list is switched to writable because CSLA's read-only list base rejects Add
            // while IsReadOnly is true, and events are muted so the additions raise no per-item
            // notifications.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            //Create Database object from EntLib. This assumes a default database defined.
            SqlDatabase dbConn = CPUtilities.CreateDatabase();

            //Create SQL Command Wrapper object for calling a sql string directly
            StringBuilder sbSql = new StringBuilder();
            // The SQL text has no parameters. Deleted=0 leaves out soft-deleted rows, and ORDER BY
            // fixes the order in which items are added. NOLOCK lets the read see uncommitted rows.
            sbSql.Append("SELECT HelpDeskId, Description ");
            sbSql.Append("FROM HelpDesk WITH (NOLOCK) ");
            sbSql.Append("WHERE Deleted=0 ");
            sbSql.Append("ORDER BY Description ");
            using (DbCommand cmdSql = CPUtilities.GetSqlStringCommand(dbConn, sbSql.ToString()))
            {
                //Execute command to load the data reader object
                using (CPSafeDataReader drData = new CPSafeDataReader(dbConn.ExecuteReader(cmdSql)))
                {
                    while (drData.Read())
                    {
                        this.Add(new NameValuePair(drData.GetGuid("HelpdeskId"), drData.GetString("Description")));
                    }
                }
            }

            // Relocking only after the reader and command are disposed means the finished list is
            // read-only again. If a read throws, these lines are skipped.
            IsReadOnly = true;
            RaiseListChangedEvents = true;

        }

        protected void DataPortal_Fetch(CriteriaGetHelpdesks criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            //Create Database object from EntLib. This assumes a default database defined.
            SqlDatabase dbConn = CPUtilities.CreateDatabase();

            // A general-purpose procedure chooses its query through @Category. Parameters this
            // lookup does not use are sent as empty strings rather than being left out.
            using (DbCommand cmdProc = CPUtilities.GetStoredProcCommand(dbConn, "GetRequestDataList"))
            {
                dbConn.AddInParameter(cmdProc, "@Category", DbType.String, "getHelpDesk");
                // The resource Guid is sent in its string form because the parameter is declared
                // as DbType.String here. The search query instead binds it as DbType.Guid.
                dbConn.AddInParameter(cmdProc, "@ResourceId", DbType.String, criteria.ResourceId.ToString());
                dbConn.AddInParameter(cmdProc, "@ProductId", DbType.String, string.Empty);
                dbConn.AddInParameter(cmdProc, "@EngagementId", DbType.String, criteria.EngagementId);
                dbConn.AddInParameter(cmdProc, "@RequestType", DbType.String, string.Empty);
                dbConn.AddInParameter(cmdProc, "@RequestCategoryCode", DbType.String, string.Empty);
                dbConn.AddInParameter(cmdProc, "@CustomerId", DbType.String, string.Empty);
                dbConn.AddInParameter(cmdProc, "@RequestId", DbType.String, string.Empty);
                dbConn.AddInParameter(cmdProc, "@Hour", DbType.String, string.Empty);

                using (CPSafeDataReader drData = new CPSafeDataReader(dbConn.ExecuteReader(cmdProc)))
                {
                    while (drData.Read())
                    {
                        // Each result row must expose HelpdeskId and Description columns, or the
                        // reader lookups fail.
                        this.Add(new NameValuePair(drData.GetGuid("HelpdeskId"), drData.GetString("Description")));

                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetHelpDesksByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            //Create Database object from EntLib. This assumes a default database defined.
            SqlDatabase dbConn = CPUtilities.CreateDatabase();

            //Create SQL Command Wrapper object for calling a sql string directly
            StringBuilder sbSql = new StringBuilder();
            // TOP is applied to the outer select over the filtered subquery, and the outer ORDER
            // BY decides which rows fall within the cap.
            sbSql.Append("SELECT   TOP ( @MaxRecords + 1 ) * ");
            sbSql.Append("FROM     (SELECT  HelpDeskId, Description ");
            sbSql.Append("          FROM    HelpDesk WITH (NOLOCK) ");
            sbSql.Append("          WHERE   Deleted=0 ");
            // Keeps only help desks for which dbo.F_IsReqAvail, given the resource id and this
            // help desk's id, returns a value greater than 1.
            sbSql.Append("                  AND dbo.F_IsReqAvail(@ResourceId,null,HelpDeskId,null,1) > 1 ");
            sbSql.Append("                  AND Description LIKE @SearchString ESCAPE '|') AS HelpDeskList ");
            sbSql.Append("ORDER BY Description ");
            using (DbCommand cmdSql = CPUtilities.GetSqlStringCommand(dbConn, sbSql.ToString()))
            {
                // The parameters are bound by name to the placeholders in the SQL text. A negative
                // or zero MaxRecords is passed through unchanged to TOP.
                dbConn.AddInParameter(cmdSql, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dbConn.AddInParameter(cmdSql, "@ResourceId", DbType.Guid, criteria.ResourceId);
                dbConn.AddInParameter(cmdSql, "@SearchString", DbType.String, criteria.SearchString);

                //Execute command to load the data reader object
                using (CPSafeDataReader drData = new CPSafeDataReader(dbConn.ExecuteReader(cmdSql)))
                {
                    while (drData.Read())
                    {
                        this.Add(new NameValuePair(drData.GetGuid("HelpDeskId"), drData.GetString("Description")));
                    }
                }
            }

            // Restores the read-only, event-raising state that callers of the factory methods
            // receive.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}
