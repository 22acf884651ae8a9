// ReSharper disable InconsistentNaming

using System;
using System.Data;
using System.Data.Common;
using System.Text;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a list of request Id's and related request numbers
    /// </summary>
    /// <remarks>
    /// This class is used to retrieve a list of request numbers
    /// </remarks>
    [Serializable]
    public class RequestNumberNameValueList : CPNameValueListBase<Guid, string>
	{
        #region Factory Methods
        /// <summary>
        /// Get a list of request numbers
        /// </summary>
        /// <param name="searchString">Search string used to filter request numbers, empty if fetching all</param>
        /// <param name="maxRecords">Maximum records value, kept in the criteria</param>
        /// <param name="resourceId">Logged in resource</param>
        /// <returns>List of request numbers</returns>
        public static RequestNumberNameValueList GetList(string searchString, int maxRecords, Guid resourceId)
		{
            // The criteria object carries the search string, the record cap and the caller's
            // resource id to DataPortal_Fetch; the list is built there, not here.
            return DataPortal.Fetch<RequestNumberNameValueList>(new CriteriaGetRequest(searchString, maxRecords, resourceId));
		}
        #endregion Factory Methods

        #region Data Access & Retrieval

        /// <summary>
        /// Creates the SQL query for RNV FetchList
        /// </summary>
        /// <returns>SQL Query</returns>
        private StringBuilder BuildSQL(CriteriaGetRequest criteria)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT r.requestid, r.requestNum ");
            sb.Append("FROM Request r WITH (NOLOCK) ");
            sb.Append("INNER JOIN resources re WITH (NOLOCK)  ");
            sb.Append("ON re.resourceid = r.initiator ");
            sb.Append("WHERE re.resourceid = r.initiator and r.RequestStatus <> 'pen' ");
            // Only requests the function reports as available to @UserId are kept, and pending
            // requests are excluded in both branches.
            sb.Append("and dbo.F_IsReqAvail(@UserId, r.RequestId, r.HelpDeskId, r.QueueId, 0) > 0 ");
            // The prefix filter is appended only when the search string is non-empty, and
            // AddParameters adds @Criteria under the same test, so the two checks must stay in
            // step or the command will reference an undeclared parameter. A null search string
            // throws here on Length.
            sb.Append(criteria.SearchString.Length > 0 ? " AND r.RequestNum LIKE @Criteria + '%'" : string.Empty);
            // UNION ALL keeps duplicates: a request whose initiator id matches both a resource and
            // a contact row appears once per match.
            sb.Append(" UNION ALL ");
            sb.Append("SELECT r.requestid, r.requestNum ");
            sb.Append("FROM Request r WITH (NOLOCK) ");
            sb.Append("INNER JOIN contact c WITH (NOLOCK) ");
            sb.Append("ON c.contactid = r.initiator ");
            sb.Append("WHERE r.RequestStatus <> 'pen' ");
            sb.Append("and dbo.F_IsReqAvail(@UserId, r.RequestId, r.HelpDeskId, r.QueueId, 0) > 0 ");
            sb.Append(criteria.SearchString.Length > 0 ? " AND r.RequestNum LIKE @Criteria + '%'" : string.Empty);
            // The ORDER BY sorts the combined result of both SELECTs by request number, so the
            // list comes back sorted whatever branch each row came from.
            sb.Append("ORDER BY requestNum ");

            return sb;
        }

        private void AddParameters(SqlDatabase db, DbCommand cw, CriteriaGetRequest criteria)
        {
            // @UserId is always needed because both branches of the union call the availability
            // function with it.
            db.AddInParameter(cw, "@UserId", DbType.Guid, criteria.ResourceId);
            // Must match the condition BuildSQL uses for the LIKE clause; see the comment there.
            if ( criteria.SearchString.Length > 0)
            {
                db.AddInParameter(cw, "@Criteria", DbType.String, criteria.SearchString);
            }
        }

        /// <summary>
        /// Load list with view data.
        /// </summary>
        /// <param name="criteria">search criteria</param>
        protected void DataPortal_Fetch(CriteriaGetRequest criteria)
        {
            // List-changed events are muted and the list unlocked while rows are added, then
            // restored in reverse order once loading finishes, so consumers see one finished
            // read-only list.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            
            using (DbCommand cw = CPUtilities.GetSqlStringCommand(db, BuildSQL(criteria).ToString()))
            {
                AddParameters(db, cw, criteria);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cw)))
                {
                    while (dataReader.Read())
                    {
                        // The request id is the key and the request number the display value.
                        this.Add(new NameValuePair(dataReader.GetGuid("requestid"), dataReader.GetString("requestNum")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion Data Access & Retrieval

        #region CriteriaBase
        /// <summary>
        /// Represents the criteria used to fetch a list of request numbers
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRequest : CPCriteriaBase<CriteriaGetRequest>
        {
            #region Properties
            /// <summary>
            /// String to search for request number with, empty if getting all request numbers
            /// </summary>
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Maximum records value
            /// </summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            /// <summary>
            /// ResourceId of the logged in user
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            #endregion Properties

            #region Property Externals

            /// <summary>
            /// Defines the SearchString property
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            /// <summary>
            /// Defines the MaxRecords property
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary>
            /// Defines the ResourceId property
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            #endregion Property Externals

            #region Clone/Constructors

            /// <summary>
            /// Internal constructor, needed for serialization/deserialization
            /// </summary>
            internal CriteriaGetRequest()
            { /* Require use of factory method */ }

            /// <summary>
            /// Indicates  if new criteria class is being initialized
            /// </summary>
            /// <param name="searchString">request number search string</param>
            /// <param name="maxRecords">Maximum records value</param>
            /// <param name="resourceId">logged in resource</param>
            internal CriteriaGetRequest(string searchString, int maxRecords, Guid resourceId)
            {
                SearchString = searchString;
                // MaxRecords is stored in the criteria, but the query built from these criteria
                // does not apply it, so all matching rows are returned.
                MaxRecords = maxRecords;
                ResourceId = resourceId;
            }
            #endregion Clone/Constructors
        }
        #endregion CriteriaBase
    }
}
