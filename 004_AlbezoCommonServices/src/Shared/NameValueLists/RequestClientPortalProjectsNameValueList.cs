/*
 * Looks up active, non-deleted projects flagged as available to guests whose name matches a
 * caller-supplied LIKE pattern, and returns them as a read-only list keyed by project id. Each
 * static factory wraps its arguments in a criteria object and calls DataPortal.Fetch. CSLA then
 * routes the call to the DataPortal_Fetch overload whose parameter type matches that criteria, so
 * one path filters by engagement and the other by customer. Both fetches run the same query shape,
 * differing only in the id column, and fill the list with one pair per row.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>RequestClientPortalProjectsNameValueList</summary>
    [Serializable]
    public class RequestClientPortalProjectsNameValueList : CPNameValueListBase<Guid, RequestClientPortalProjectsNameValueList.RequestClientPortalProjectsResult>
    {
        // Class Factory
        public static RequestClientPortalProjectsNameValueList GetRequestClientPortalProjects(Guid engagementId, string searchString, int maxRecords)
        {
            // The criteria type picks the engagement overload of DataPortal_Fetch below.
            return DataPortal.Fetch<RequestClientPortalProjectsNameValueList>(new CriteriaGetRequestClientPortalProjects(engagementId, searchString, maxRecords));
        }

        // Class Factory
        public static RequestClientPortalProjectsNameValueList GetRequestClientPortalProjectsbyCustomer(Guid customerId, string searchString, int maxRecords)
        {
            // Passing the customer criteria type makes CSLA call the customer overload of
            // DataPortal_Fetch.
            return DataPortal.Fetch<RequestClientPortalProjectsNameValueList>(new CriteriaGetRequestClientPortalProjectsbyCustomer(customerId, searchString, maxRecords));
        }

        // Data Access routine
        protected void DataPortal_Fetch(CriteriaGetRequestClientPortalProjects criteria)
        {
            // The list is unlocked so Add can run, and change notifications are held back until
            // the fill is done.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var dba = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();

            // TOP takes MaxRecords + 1, so the list can hold one entry more than asked for:
            // maxRecords 10 gives up to 11 entries. With no ORDER BY, which rows are kept and
            // their order are not defined.
            sb.Append(" select top ( @MaxRecords + 1 ) ProjectId ");
            sb.Append("		, Name ");
            // The NOLOCK table hint reads without taking shared locks.
            sb.Append(" from	Project WITH (NOLOCK) ");
            sb.Append(" where	EngagementId = @EngagementID ");
            // Only rows with status 'A', Deleted equal to 0x0 and AvailtoGuest equal to 0x1
            // qualify.
            sb.Append("		and ProjectStatus ='A' ");
            sb.Append("		and Deleted = 0x0 ");
            sb.Append("		and AvailtoGuest = 0x1 ");
            sb.Append("        and Name IS NOT NULL ");
            // The search string is used as the whole pattern and no wildcards are added here, so
            // the caller supplies any % or _. Because of ESCAPE '|', a '|' placed before a
            // wildcard makes it match literally, e.g. '50|%%' matches names starting with "50%".
            sb.Append("        and Name LIKE @SearchString ESCAPE '|' ");

            using (var cmd = CPUtilities.GetSqlStringCommand(dba, sb.ToString()))
            {
                // Every value reaches the query as a parameter, and none is concatenated into the
                // SQL text.
                dba.AddInParameter(cmd, "@EngagementID", DbType.Guid, criteria.EngagementId);
                dba.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dba.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(dba.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // ProjectId is both the pair's key and a field of the value object, so the
                        // same id appears twice in each entry.
                        Add(new NameValuePair(dr.GetGuid("ProjectId"), new RequestClientPortalProjectsResult(dr.GetGuid("ProjectId"), dr.GetString("Name"))));
                    }
                }
            }

            // These are set in the reverse order of the start, so the list is locked again before
            // notifications resume.
            IsReadOnly = true;
            RaiseListChangedEvents = true;

        }

        // Data Access routine
        protected void DataPortal_Fetch(CriteriaGetRequestClientPortalProjectsbyCustomer criteria)
        {
            // This follows the same steps as the engagement fetch above. Only the WHERE column and
            // its parameter differ.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var dba = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();

            sb.Append(" select top ( @MaxRecords + 1 ) ProjectId ");
            sb.Append("		, Name ");
            sb.Append(" from	Project WITH (NOLOCK) ");
            // Rows are filtered by CustomerId, not EngagementId. All other conditions match the
            // engagement query.
            sb.Append(" where	CustomerId = @CustomerID ");
            sb.Append("		and ProjectStatus ='A' ");
            sb.Append("		and Deleted = 0x0 ");
            sb.Append("		and AvailtoGuest = 0x1 ");
            sb.Append("        and Name IS NOT NULL ");
            sb.Append("        and Name LIKE @SearchString ESCAPE '|' ");

            using (var cmd = CPUtilities.GetSqlStringCommand(dba, sb.ToString()))
            {
                dba.AddInParameter(cmd, "@CustomerID", DbType.Guid, criteria.CustomerId);
                dba.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dba.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(dba.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ProjectId"), new RequestClientPortalProjectsResult(dr.GetGuid("ProjectId"), dr.GetString("Name"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #region Properties & Structures

        /// <summary>RequestClientPortalProjectsResult</summary>
        // This is the 'structure' the the collection will be filled with
        [Serializable]
        public class RequestClientPortalProjectsResult
        {
            public System.Guid ProjectId { get; set; }
            public string Name { get; set; }

            /// <summary>
            /// Both values are set only from the ProjectId and Name columns of each row.
            /// </summary>
            public RequestClientPortalProjectsResult(System.Guid projectId, string name)
            {
                ProjectId = projectId;
                Name = name;
            }
        }

        #endregion

        #region Criteria

        // This is the Criteria object that filters the returned list
        [Serializable]
        protected internal class CriteriaGetRequestClientPortalProjects : CPCriteriaBase<CriteriaGetRequestClientPortalProjects>
        {
            /// <summary>
            /// These are CSLA managed properties. LoadProperty stores each value directly, with no
            /// authorization or business-rule checks, and ReadProperty reads it back the same way.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            /// <summary>
            /// This constructor leaves every property at its default. The factories use the
            /// three-argument constructor instead.
            /// </summary>
            internal CriteriaGetRequestClientPortalProjects()
            {
            }

            /// <summary>
            /// The values are stored unchanged, so an empty or negative maxRecords, or an unescaped
            /// search string, goes on to the query as given.
            /// </summary>
            internal CriteriaGetRequestClientPortalProjects(Guid engagementId, string searchString, int maxRecords)
            {
                EngagementId = engagementId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// This mirrors the engagement criteria, with CustomerId taking the place of EngagementId.
        /// Its distinct type is what selects the customer fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRequestClientPortalProjectsbyCustomer : CPCriteriaBase<CriteriaGetRequestClientPortalProjectsbyCustomer>
        {
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId

            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetRequestClientPortalProjectsbyCustomer()
            {
            }

            /// <summary>
            /// The factory passes its customerId, searchString and maxRecords straight through, and
            /// the customer fetch reads each one into a query parameter.
            /// </summary>
            internal CriteriaGetRequestClientPortalProjectsbyCustomer(Guid customerId, string searchString, int maxRecords)
            {
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        #endregion
    }
}
