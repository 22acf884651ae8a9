/*
 * Loads read-only lists that pair request Guids with display text through the CSLA data portal.
 * Each of the three static factories wraps its arguments in a different criteria object, and
 * DataPortal.Fetch picks the DataPortal_Fetch overload whose parameter matches that criteria type.
 * All three overloads follow one sequence: turn off list-changed events and unlock the list, run a
 * stored procedure or parameterized SQL text, add one pair per row read, then lock the list and
 * turn events back on. Nothing is cached between calls, so every list reflects the database at the
 * time of the fetch.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keys are request ids and values are the text shown for each request. The three fetch paths
    /// differ only in which rows they select and which columns supply the pair.
    /// </summary>
    [Serializable]
    public class ParentRequestsNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Criteria

        /// <summary>
        /// Carries the GetParentRequests arguments across the data portal. Its type is what sends
        /// the fetch to the stored-procedure overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetParentRequests : CPCriteriaBase<CriteriaGetParentRequests>
        {
            #region Properties

            /// <summary>
            /// The CSLA serializer transfers only registered properties, so a new criterion needs
            /// its own registration and a ReadProperty/LoadProperty pair like these.
            /// </summary>
            public static readonly PropertyInfo<Guid> UserIdProperty =
              RegisterProperty<Guid>(c => c.UserId);
            internal Guid UserId
            {
                get { return ReadProperty(UserIdProperty); }
                // LoadProperty stores the value directly, without running business or
                // authorization rules.
                set { LoadProperty(UserIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> RequestIdProperty =
               RegisterProperty<Guid>(c => c.RequestId);
            internal Guid RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchForProperty =
                RegisterProperty<string>(c => c.SearchFor);
            internal string SearchFor
            {
                get { return ReadProperty(SearchForProperty); }
                set { LoadProperty(SearchForProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty =
                RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion

            #region Constructors

            internal CriteriaGetParentRequests()
            { /* Required by MobileFormatter */ }

            internal CriteriaGetParentRequests(Guid userId, Guid requestId, string searchFor, int maxRecords)
            {
                UserId = userId;
                RequestId = requestId;
                SearchFor = searchFor;
                MaxRecords = maxRecords;
            }

            #endregion
        }

        /// <summary>
        /// Carries the GetRelatedRequests arguments. Unlike the parent criteria it adds
        /// RequestType, which the SQL text compares for an exact match.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRelatedRequests : CPCriteriaBase<CriteriaGetRelatedRequests>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> UserIdProperty =
              RegisterProperty<Guid>(c => c.UserId);
            internal Guid UserId
            {
                get { return ReadProperty(UserIdProperty); }
                set { LoadProperty(UserIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> RequestIdProperty =
               RegisterProperty<Guid>(c => c.RequestId);
            internal Guid RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestTypeProperty =
               RegisterProperty<string>(c => c.RequestType);
            internal string RequestType
            {
                get { return ReadProperty(RequestTypeProperty); }
                set { LoadProperty(RequestTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchForProperty =
                RegisterProperty<string>(c => c.SearchFor);
            internal string SearchFor
            {
                get { return ReadProperty(SearchForProperty); }
                set { LoadProperty(SearchForProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty =
                RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion

            #region Constructors

            internal CriteriaGetRelatedRequests()
            { /* Required by MobileFormatter */ }

            internal CriteriaGetRelatedRequests(Guid userId, Guid requestId, string requestType, string searchFor, int maxRecords)
            {
                UserId = userId;
                RequestId = requestId;
                RequestType = requestType;
                SearchFor = searchFor;
                MaxRecords = maxRecords;
            }

            #endregion
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Returns a list with the request that has this id, or an empty list when no Request row
        /// matches.
        /// </summary>
        public static ParentRequestsNameValueList GetParentRequestById(Guid requestId)
        {
            return DataPortal.Fetch<ParentRequestsNameValueList>(new SingleCriteria<ParentRequestsNameValueList, Guid>(requestId));
        }

        /// <summary>
        /// The arguments go unchanged to the GetAccessibleRequests stored procedure, and the
        /// database decides how they filter the rows.
        /// </summary>
        public static ParentRequestsNameValueList GetParentRequests(Guid userId, Guid requestId, string searchFor, int maxRecords)
        {
            return DataPortal.Fetch<ParentRequestsNameValueList>(new CriteriaGetParentRequests(userId,requestId, searchFor, maxRecords));
        }

        public static ParentRequestsNameValueList GetRelatedRequests(Guid userId, Guid requestId,string requestType, string searchFor, int maxRecords)
        {
            return DataPortal.Fetch<ParentRequestsNameValueList>(new CriteriaGetRelatedRequests(userId, requestId, requestType, searchFor, maxRecords));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Passes all four criteria values to GetAccessibleRequests and reads each returned row's
        /// Id and Name columns into a pair.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetParentRequests criteria)
        {
            // After a fetch the list is read-only, so it has to be unlocked before Add works. With
            // events off, adding rows does not raise a change notification for each row.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetAccessibleRequests"))
            {
                db.AddInParameter(dbCommand, "@UserId", DbType.Guid, criteria.UserId);
                db.AddInParameter(dbCommand, "@RequestId", DbType.Guid, criteria.RequestId);
                db.AddInParameter(dbCommand, "@SearchFor", DbType.String, criteria.SearchFor);
                db.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {

                    while (reader.Read())
                    {
                        // Pairs are added in the order the procedure returns the rows.
                        this.Add(new NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("Id"), reader.GetString("Name")));
                    }
                }
            }
            // Locks the list again so callers get it read-only, and turns events back on once all
            // rows are in.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetRelatedRequests criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            // Picks distinct requests of the given type whose RequestNum starts with SearchFor. It
            // excludes the request itself and every request that RequestDependencies already
            // records under it as parent, and keeps only rows for which dbo.F_ISREQAVAIL, given
            // the user id, returns a positive value. For example, SearchFor 'AB' matches numbers
            // beginning with AB, and a '|' in it acts as the escape character. TOP (@MaxRecords +
            // 1) returns one row more than asked, so MaxRecords = 10 gives at most 11 pairs,
            // sorted by RequestNum.
            StringBuilder sb = new StringBuilder(@"SELECT DISTINCT TOP (@MaxRecords + 1)  R.RequestId, 
				R.RequestNum 
 FROM   Request R WITH (NOLOCK) 
 WHERE  (RequestNum LIKE @SearchStr + '%' ESCAPE '|') 
	   AND RequestType = @RequestType 
	   AND R.RequestId <> @ParentRequestId1 
	   AND R.RequestId NOT IN (SELECT RD.RequestId 
							   FROM   RequestDependencies RD WITH (NOLOCK) 
							   WHERE  RD.parentrequestid = @ParentRequestId2) 
	   AND dbo.F_ISREQAVAIL(@ResourceId,R.RequestId,R.HelpdeskId,R.queueid, 
							0) > 0 
 ORDER BY R.RequestNum ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(dbCommand, "@SearchStr", DbType.String, criteria.SearchFor);
                db.AddInParameter(dbCommand, "@RequestType", DbType.String, criteria.RequestType);
                // The same request id is bound twice: once for the self-exclusion and once for the
                // dependency subquery.
                db.AddInParameter(dbCommand, "@ParentRequestId1", DbType.Guid, criteria.RequestId);
                db.AddInParameter(dbCommand, "@ParentRequestId2", DbType.Guid, criteria.RequestId);
                // The user id reaches the availability function as @ResourceId.
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.UserId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {

                    while (reader.Read())
                    {
                        // RequestNum becomes the display value, and the pairs keep the ORDER BY
                        // RequestNum sequence.
                        this.Add(new NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("RequestId"), reader.GetString("RequestNum")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Reads every row that matches the id. If no row matches, the loop never runs and the list
        /// stays empty.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<ParentRequestsNameValueList, Guid> criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT RequestId, ");
            // ISNULL turns a missing request number into an empty string, so such a request still
            // gets a pair with blank display text.
            sb.Append("       Isnull(RequestNum,'') RequestNum ");
            sb.Append("FROM   Request WITH (NOLOCK) ");
            sb.Append("WHERE  RequestId = @RequestId");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(dbCommand, "@RequestId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {

                    while (reader.Read())
                    {
                        this.Add(new NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("RequestId"), reader.GetString("RequestNum")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
