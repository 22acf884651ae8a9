/*
 * Builds a read-only, searchable list of resource managers keyed by resource id, either for one
 * resource request or for one workgroup. Each static factory wraps its arguments in a criteria
 * object and hands it to the CSLA data portal, which calls the DataPortal_Fetch overload whose
 * parameter type matches that criteria. Both fetches first read the alternate-name separator from
 * ServerSettings. They then run a four-branch UNION query covering direct managers and role-based
 * managers, both for the workgroup itself and for every workgroup whose OBS code is a prefix of
 * its own and that has ResourceManagerIncludeChild set. The rows are filtered by the search
 * pattern, sorted by name and added as Result items.
 */
using System;
using System.Data;
using System.Linq;

using Albezo.CommonServices.BO;

using Csla;
using Csla.Core;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name/value list of resource managers for a resource request or a workgroup.
    /// </summary>
    [Serializable]
    public class ResourceRequestRMManagerNameValueList : CPNameValueListBase<System.Guid, ResourceRequestRMManagerNameValueList.Result>
    {
        /// <summary>
        /// Finds managers through the request's ManagerWorkgroupId. The search string is sent
        /// unchanged as a LIKE pattern with '|' as the escape character, so callers supply their
        /// own wildcards. Without a % or _, it only matches a whole name, alternate name or
        /// combined value.
        /// </summary>
        public static ResourceRequestRMManagerNameValueList GetList(string searchString, Guid requestId)
        {
            return DataPortal.Fetch<ResourceRequestRMManagerNameValueList>(new CriteriaGetRMManager(searchString, requestId));
        }

        /// <summary>
        /// Same search as GetList, but it starts from a workgroup id directly, so no
        /// ProjectedResourcesRequest row is needed.
        /// </summary>
        public static ResourceRequestRMManagerNameValueList GetRMManagerByWGId(string searchString, System.Guid workgroupId)
        {
            return DataPortal.Fetch<ResourceRequestRMManagerNameValueList>(new CriteriaGetRMManagerByWGId(searchString, workgroupId));
        }

        protected void DataPortal_Fetch(CriteriaGetRMManager criteria)
        {
            string AlternateNameSeparator = string.Empty;

            // Change notifications are turned off and the read-only flag is cleared so that Add
            // can fill the list. Both are restored once loading ends.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db;

            db = CPUtilities.CreateDatabase();

            // ExecuteScalar returns the first column of the first row. Convert.ToString turns a
            // missing row or a DBNull into an empty string, so the separator is never null.
            using (DbCommand getCmd = CPUtilities.GetSqlStringCommand(db, "SELECT AlternateNameSeparator FROM ServerSettings"))
            {
                AlternateNameSeparator = Convert.ToString(db.ExecuteScalar(getCmd));
            }

            StringBuilder sb = new StringBuilder(512);

            // The outer SELECT wraps the four branches as derived table T, so that a single search
            // filter and sort apply to all of them. UNION also drops identical rows, so a manager
            // reached by several paths is listed once.
            sb.Append(" SELECT RManager, ResourceId, AlternateName ");
            sb.Append(" FROM ( ");
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            // Branch one: resources registered directly as managers of the request's manager
            // workgroup.
            sb.Append(" FROM ProjectedResourcesRequest PR WITH (NOLOCK) INNER JOIN ");
            sb.Append(" WorkgroupResourceManagers WR WITH (NOLOCK) ON PR.ManagerWorkgroupId = WR.WorkgroupId INNER JOIN ");
            sb.Append(" Resources R WITH (NOLOCK) ON WR.ResourceId = R.ResourceId ");
            sb.Append(" WHERE PR.Requestid = @RequestId ");
            sb.Append(" UNION ");
            // Branch two: every resource holding a role that is registered as a manager role of
            // that workgroup.
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM ProjectedResourcesRequest PR WITH (NOLOCK) INNER JOIN ");
            sb.Append(" WorkgroupRoleManagers WM  WITH (NOLOCK) ON PR.ManagerWorkgroupId = WM.WorkgroupId INNER JOIN ");
            sb.Append(" ResourceRole RR WITH (NOLOCK) ON WM.RoleId = RR.RoleId INNER JOIN ");
            sb.Append(" Resources R WITH (NOLOCK) ON RR.ResourceId = R.ResourceId ");
            sb.Append(" WHERE PR.Requestid = @RequestId ");
            sb.Append(" UNION ");
            // Branch three uses nested join syntax, and its ON clauses bind from the innermost
            // join outward. WP matches when its OBS is a prefix of WC's OBS. For example, WC.OBS
            // '0102' and WP.OBS '01' give LEFT('0102', 2) = '01'. WC also matches itself.
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM Resources R WITH (NOLOCK) INNER JOIN ");
            sb.Append(" ProjectedResourcesRequest PR WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WC WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WP WITH (NOLOCK) ON LEFT(WC.OBS, LEN(WP.OBS)) = WP.OBS ON PR.ManagerWorkgroupId = WC.WorkgroupId INNER JOIN ");
            sb.Append(" WorkgroupResourceManagers WR WITH (NOLOCK) ON WP.WorkgroupId = WR.WorkgroupId ON R.ResourceId = WR.ResourceId ");
            sb.Append(" WHERE PR.Requestid = @RequestId ");
            // Inherited managers count only when both workgroups are not deleted and the higher
            // workgroup passes its managers down via ResourceManagerIncludeChild.
            sb.Append(" AND (WP.Deleted = 0) AND (WC.Deleted = 0) AND (WP.ResourceManagerIncludeChild = 1) ");
            sb.Append(" UNION ");
            // Branch four: the same prefix walk as branch three, but through manager roles and the
            // resources holding them.
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM Resources R WITH (NOLOCK) INNER JOIN ");
            sb.Append(" ProjectedResourcesRequest PR WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WC WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WP WITH (NOLOCK) ON LEFT(WC.OBS, LEN(WP.OBS)) = WP.OBS ON PR.ManagerWorkgroupId = WC.WorkgroupId INNER JOIN ");
            sb.Append(" WorkgroupRoleManagers WM WITH (NOLOCK) ON WP.WorkgroupId = WM.WorkgroupId INNER JOIN ");
            sb.Append(" ResourceRole RR WITH (NOLOCK) ON WM.RoleId = RR.RoleId ON R.ResourceId = RR.ResourceId ");
            sb.Append(" WHERE PR.Requestid = @RequestId ");
            sb.Append(" AND (WP.Deleted = 0) AND (WC.Deleted = 0) AND (WP.ResourceManagerIncludeChild = 1) ");
            sb.Append(" ) AS T ");
            // A row passes if the pattern matches the name, the alternate name, or name +
            // separator + alternate name. With separator ' - ', name 'Smith' and alternate 'JS',
            // the pattern '%h - J%' matches only through the combined value. Under SQL Server's
            // default null concatenation, a NULL alternate name makes the combined test false.
            sb.Append(" WHERE   (T.RManager like @SearchString ESCAPE '|'  ");
            sb.Append("        OR T.AlternateName like @SearchString ESCAPE '|' ");
            sb.Append("        OR (T.RManager + @ConCat + T.AlternateName like @SearchString ESCAPE '|')) ");
            // Rows are added in this order, so the list is sorted by manager name.
            sb.Append(" ORDER BY RManager ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // All three values are bound as parameters, and each name must match its
                // placeholder in the query text.
                db.AddInParameter(cmd, "@ConCat", DbType.String, AlternateNameSeparator);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@RequestId", DbType.Guid, criteria.RequestId);

                using (var dr = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The resource id serves both as the list key and inside the Result item,
                        // which also carries the display name and alternate name.
                        Add(new NameValuePair(dr.GetGuid("ResourceId"), new Result(dr.GetGuid("ResourceId"), dr.GetString("RManager"), dr.GetString("AlternateName"))));
                    }
                }
            }
            // Seals the list once loading ends. Later Add calls from callers are then rejected.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Mirrors the request-based fetch. Here the four branches filter on the workgroup id
        /// itself rather than joining through ProjectedResourcesRequest.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRMManagerByWGId criteria)
        {
            string AlternateNameSeparator = string.Empty;

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db;

            db = CPUtilities.CreateDatabase();

            // Same separator lookup as in the request-based fetch. It is repeated here because
            // each fetch opens its own database object.
            using (DbCommand getCmd = CPUtilities.GetSqlStringCommand(db, "SELECT AlternateNameSeparator FROM ServerSettings"))
            {
                AlternateNameSeparator = Convert.ToString(db.ExecuteScalar(getCmd));
            }
            StringBuilder sb = new StringBuilder(512);

            sb.Append(" SELECT RManager, ResourceId, AlternateName ");
            sb.Append(" FROM ( ");
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM WorkgroupResourceManagers WR WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Resources R WITH (NOLOCK) ON WR.ResourceId = R.ResourceId ");
            // The placeholder spelled @WorgroupId is used in all four branches. It must stay
            // identical to the name added as a parameter below.
            sb.Append(" WHERE WR.WorkgroupId = @WorgroupId ");
            sb.Append(" UNION ");
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM WorkgroupRoleManagers WM  WITH (NOLOCK) INNER JOIN ");
            sb.Append(" ResourceRole RR WITH (NOLOCK) ON WM.RoleId = RR.RoleId INNER JOIN ");
            sb.Append(" Resources R WITH (NOLOCK) ON RR.ResourceId = R.ResourceId ");
            sb.Append(" WHERE WM.WorkgroupId = @WorgroupId ");
            sb.Append(" UNION ");
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM Resources R WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WC WITH (NOLOCK) INNER JOIN ");
            // Same OBS prefix match as in the request-based query, but here WC is pinned by the
            // WHERE clause instead of by a join to the request.
            sb.Append(" Workgroup WP WITH (NOLOCK) ON LEFT(WC.OBS, LEN(WP.OBS)) = WP.OBS INNER JOIN ");
            sb.Append(" WorkgroupResourceManagers WR WITH (NOLOCK) ON WP.WorkgroupId = WR.WorkgroupId ON R.ResourceId = WR.ResourceId ");
            sb.Append(" WHERE (WP.Deleted = 0) AND (WC.Deleted = 0) AND (WP.ResourceManagerIncludeChild = 1) AND WC.WorkgroupId = @WorgroupId ");
            sb.Append(" UNION ");
            sb.Append(" SELECT R.Name AS RManager, R.ResourceId, R.AlternateName ");
            sb.Append(" FROM Resources R WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WC WITH (NOLOCK) INNER JOIN ");
            sb.Append(" Workgroup WP WITH (NOLOCK) ON LEFT(WC.OBS, LEN(WP.OBS)) = WP.OBS INNER JOIN ");
            sb.Append(" WorkgroupRoleManagers WM WITH (NOLOCK) ON WP.WorkgroupId = WM.WorkgroupId INNER JOIN ");
            sb.Append(" ResourceRole RR WITH (NOLOCK) ON WM.RoleId = RR.RoleId ON R.ResourceId = RR.ResourceId ");
            sb.Append(" WHERE (WP.Deleted = 0) AND (WC.Deleted = 0) AND (WP.ResourceManagerIncludeChild = 1) AND WC.WorkgroupId = @WorgroupId  ");
            sb.Append(" ) AS T ");
            sb.Append(" WHERE   (T.RManager like @SearchString ESCAPE '|'  ");
            sb.Append("        OR T.AlternateName like @SearchString ESCAPE '|' ");
            sb.Append("        OR (T.RManager + @ConCat + T.AlternateName like @SearchString ESCAPE '|')) ");
            sb.Append(" ORDER BY RManager ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ConCat", DbType.String, AlternateNameSeparator);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                // The workgroup id is bound under the same spelling used in the query text.
                db.AddInParameter(cmd, "@WorgroupId", DbType.Guid, criteria.WorkgroupId);

                using (var dr = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ResourceId"), new Result(dr.GetGuid("ResourceId"), dr.GetString("RManager"), dr.GetString("AlternateName"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }


        #region Criteria
        /// <summary>
        /// Carries the search pattern and request id through the data portal. Its type selects the
        /// first DataPortal_Fetch overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRMManager : CPCriteriaBase<CriteriaGetRMManager>
        {
            /// <summary>
            /// Registered CSLA properties let the criteria serialize across the data portal.
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get
                {
                    return ReadProperty(SearchStringProperty);
                }
                set
                {
                    LoadProperty(SearchStringProperty, value);
                }
            }

            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
            internal Guid RequestId
            {
                get
                {
                    return ReadProperty(RequestIdProperty);
                }
                set
                {
                    LoadProperty(RequestIdProperty, value);
                }
            }


            internal CriteriaGetRMManager()
            {
                /* Allows construction from client */
            }


            /// <summary>
            /// Used by GetList. The values are stored with LoadProperty, so no rules or
            /// authorization checks run.
            /// </summary>
            internal CriteriaGetRMManager(string searchString, System.Guid requestId)
            {
                this.SearchString = searchString;
                this.RequestId = requestId;
            }
        }

        /// <summary>
        /// Carries the search pattern and workgroup id. Its type selects the second
        /// DataPortal_Fetch overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRMManagerByWGId : CPCriteriaBase<CriteriaGetRMManagerByWGId>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get
                {
                    return ReadProperty(SearchStringProperty);
                }
                set
                {
                    LoadProperty(SearchStringProperty, value);
                }
            }

            /// <summary>
            /// The workgroup id the query filters on in all four branches.
            /// </summary>
            public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(c => c.WorkgroupId);
            internal Guid WorkgroupId
            {
                get
                {
                    return ReadProperty(WorkgroupIdProperty);
                }
                set
                {
                    LoadProperty(WorkgroupIdProperty, value);
                }
            }


            internal CriteriaGetRMManagerByWGId()
            {
                /* Allows construction from client */
            }


            /// <summary>
            /// Used by GetRMManagerByWGId to package its two arguments.
            /// </summary>
            internal CriteriaGetRMManagerByWGId(string searchString, System.Guid workgroupId)
            {
                this.SearchString = searchString;
                this.WorkgroupId = workgroupId;
            }
        }
        #endregion Criteria



        #region Item class
        /// <summary>
        /// A read-only resource manager entry of the list.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {

            #region Business Properties and Methods

            //Value property
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            /// <summary>
            /// Holds the same id that serves as the item's key in the list.
            /// </summary>
            public System.Guid ResourceId
            {
                get
                {
                    return GetProperty(ResourceIdProperty);
                }
                private set
                {
                    LoadProperty(ResourceIdProperty, value);
                }
            }

            //Name property
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            /// <summary>
            /// Filled from the RManager column, which is the resource's Name.
            /// </summary>
            public string Name
            {
                get
                {
                    return GetProperty(NameProperty);
                }
                private set
                {
                    LoadProperty(NameProperty, value);
                }
            }

            //AlternateName property
            public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(c => c.AlternateName);
            /// <summary>
            /// Filled from the AlternateName column, and it can be null when the resource has none.
            /// The setter uses LoadProperty like the others, so no rules or authorization checks
            /// run.
            /// </summary>
            public string AlternateName
            {
                get
                {
                    return GetProperty(AlternateNameProperty);
                }
                set
                {
                    LoadProperty(AlternateNameProperty, value);
                }
            }



            #endregion

            #region Constructors
            /// <summary>
            /// Parameterless constructor kept public alongside the filling constructor.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Called once per reader row during a fetch. Its private setters leave the item
            /// unchangeable to outside code, except for AlternateName.
            /// </summary>
            public Result(Guid resourceId, string name, string alternateName)
            {
                ResourceId = resourceId;
                Name = name;
                AlternateName = alternateName;
            }

            #endregion


        }



        #endregion Item class


    }
}
