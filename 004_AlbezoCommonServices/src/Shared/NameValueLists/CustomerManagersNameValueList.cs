/*
 * Looks up staff resources and returns them as read-only pairs of resource Guid and full name,
 * drawn from the Resources table joined to current workgroup memberships. Each public factory
 * wraps its arguments in a criteria object and passes it to DataPortal.Fetch, which calls the
 * DataPortal_Fetch overload whose parameter matches that criteria type. The three input-letter
 * factories share one criteria class and differ only in a type code (0, 1 or 2) that picks which
 * SQL text is built. Both fetch methods unlock the list, add every returned row, then lock it
 * again.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
#nullable enable


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Read-only CSLA name-value list keyed by resource Guid with the resource's full name as the
    /// value.
    /// </summary>
    [Serializable]
    public class CustomerManagersNameValueList : CPNameValueListBase<Guid, string>
    {
        /// <summary>
        /// Each current workgroup membership of the resource produces its own row, so a resource in
        /// two workgroups yields two pairs with the same Guid and name; an unknown Guid gives an
        /// empty list.
        /// </summary>
        public static CustomerManagersNameValueList GetManagerByResourceId(Guid resourceId)
        {

            return DataPortal.Fetch<CustomerManagersNameValueList>(new CriteriaGetManagerByResourceId(resourceId));
        }

        /// <summary>
        /// Fetch account managers that start with the given search in their full names or alternate names.
        /// </summary>
        /// <param name="searchString">the starting text to search</param>
        /// <param name="maxRecords">the number of records to restrict the return list to</param>
        public static CustomerManagersNameValueList GetAccountManagerByInputLetter(string searchString, int maxRecords)
        {
            // Type code 0 selects the query that filters only on deletion flag, resource type and
            // name prefix, with no feature check.
            return DataPortal.Fetch<CustomerManagersNameValueList>(new CriteriaGetManagersByInputLetter(searchString, maxRecords, 0));
        }

        /// <summary>
        /// Fetch Telemarketers that start with the given search in their full names or alternate names.
        /// </summary>
        /// <param name="searchString">the starting text to search</param>
        /// <param name="maxRecords">the number of records to restrict the return list to</param>
        public static CustomerManagersNameValueList GetTelemarketersByInputLetter(string searchString, int maxRecords)
        {
            // Type code 1 selects the query that requires feature code MP, MAP or MDP, granted
            // either directly to the resource or through one of its roles.
            return DataPortal.Fetch<CustomerManagersNameValueList>(new CriteriaGetManagersByInputLetter(searchString, maxRecords, 1));
        }

        /// <summary>
        /// Fetch sales reps that start with the given search in their full names or alternate names.
        /// </summary>
        /// <param name="searchString">the starting text to search</param>
        /// <param name="maxRecords">the number of records to restrict the return list to</param>
        public static CustomerManagersNameValueList GetSalesRepByInputLetter(string searchString, int maxRecords)
        {
            // Type code 2 selects the query that requires one of MOP, COP, MAO or MDO and also
            // requires the per-resource access-check function to report the row accessible.
            return DataPortal.Fetch<CustomerManagersNameValueList>(new CriteriaGetManagersByInputLetter(searchString, maxRecords, 2));
        }
        #region DataAccess

        #region Data Access


        protected void DataPortal_Fetch(CriteriaGetManagerByResourceId criteria)
        {
            // Read from the shared CSLA global context; here the value only fills the @NameSep
            // parameter.
            var serverSettings = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            // A CSLA name-value list refuses Add while read-only, so it is opened here, and change
            // notifications are muted while rows are added.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            // build the query

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT r.ResourceId, r.FullName as Name, ");
            sql.Append("            r.AlternateName, w.Name as WGName, w.AlternateName as WGAName, w.WorkgroupId ");
            sql.Append("FROM Resources r with (nolock) ");
            // Historical = 0x0 keeps only current memberships; because the joins are inner joins,
            // a resource with no current membership returns no rows at all.
            sql.Append("INNER JOIN WorkgroupMember wm with (nolock) ON r.ResourceId = wm.ResourceId AND wm.Historical = 0x0 ");
            sql.Append("INNER JOIN WorkGroup w with(nolock) ON w.WorkgroupId = wm.WorkgroupID ");
            // Unlike the search queries, no Deleted or ResourceType filter applies here.
            sql.Append("WHERE r.ResourceId = @ResourceId");

            // create the parameterized command
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@NameSep", DbType.String, serverSettings.AlternateNameSeparator);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Key is ResourceId and value is FullName, aliased as Name; rows are added
                        // in the order the reader returns them, since this query has no ORDER BY.
                        Add(new NameValuePair(dr.GetGuid("ResourceId"),dr.GetString("Name")));
                    }
                }
            }
            // The list is locked again before notifications resume, so it is read-only when change
            // events start firing.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetManagersByInputLetter criteria)
        {
            var serverSettings = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            // build the query

            StringBuilder sql = new StringBuilder();
            
            // TypeOfManager chooses one of three query texts; all return the same ResourceId and
            // Name columns and use the same parameters, so one binding and reading block below
            // serves each of them.
            if (criteria.TypeOfManager == 0)
            {
                //Account managers
                sql.Append("SELECT TOP ( @MaxRecords + 1 ) * ");
                // With the preceding TOP (@MaxRecords + 1), the outer query returns one row beyond
                // the requested limit after sorting. For example, maxRecords 20 gives at most 21
                // rows, so a list of 21 entries shows that more matches exist than were asked for.
                sql.Append("FROM (SELECT R.ResourceId, r.FullName as Name, ");
                sql.Append("            R.AlternateName, W.Name AS WGName, W.AlternateName AS WGAName, W.WorkgroupId ");
                sql.Append("FROM Resources R with(nolock) ");
                sql.Append("INNER JOIN WorkGroupMember WM with(nolock) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0x0 ");
                sql.Append("INNER JOIN WorkGroup W with(nolock) ON W.WorkgroupId = WM.WorkgroupID ");
                sql.Append("WHERE R.Deleted = 0x0 AND R.ResourceType in ('E','N') ");
                // Prefix match on either Name or AlternateName: a search of "Sm" matches "Smith".
                // With ESCAPE '|', a "|%" or "|_" in the search string is matched as a literal
                // percent or underscore. Null columns are excluded explicitly.
                sql.Append("AND ((R.Name IS NOT NULL AND R.Name LIKE @SearchString + '%' ESCAPE '|') ");
                sql.Append("      OR (R.AlternateName IS NOT NULL AND R.AlternateName LIKE @SearchString + '%' ESCAPE '|'))  ) AS tbl ");
                sql.Append(" ORDER BY Name, AlternateName");

            }
            else if (criteria.TypeOfManager == 1)
            {
                // Telemarketers
                sql.Append("SELECT TOP ( @MaxRecords + 1 ) * ");
                // DISTINCT and the UNION below reduce to one row per resource and workgroup a
                // resource that holds a qualifying feature both directly and through a role.
                sql.Append("FROM (SELECT DISTINCT R.ResourceId as ResourceId, r.FullName as Name,  ");
                sql.Append("            R.AlternateName as AlternateName, W.Name AS WGName, W.AlternateName AS WGAName, W.WorkgroupId ");
                sql.Append("FROM Resources R with(nolock) ");
                // Direct grants come from ResourceFeature; the second branch finds the same codes
                // through ResourceRole and RoleFeature.
                sql.Append("INNER JOIN ResourceFeature RF with(nolock) ON R.ResourceId = RF.ResourceId AND RF.FeatureCode IN ('MP','MAP','MDP') ");
                sql.Append("INNER JOIN WorkGroupMember WM with(nolock) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0x0 ");
                sql.Append("INNER JOIN WorkGroup W with(nolock) ON W.WorkgroupId = WM.WorkgroupID ");
                sql.Append("WHERE R.Deleted = 0x0 AND R.ResourceType in ('E','N') ");
                sql.Append("AND ((R.Name IS NOT NULL AND r.Name LIKE @SearchString + '%' ESCAPE '|') ");
                sql.Append("      OR (R.AlternateName IS NOT NULL AND R.AlternateName LIKE @SearchString + '%' ESCAPE '|')) ");

                // UNION drops rows repeated across the two branches; both branches must keep the
                // same column count and order, because the column names come from the first
                // branch.
                sql.Append("UNION ");

                sql.Append("    SELECT DISTINCT R.ResourceId, r.FullName, ");
                sql.Append("            R.AlternateName, W.Name, W.AlternateName, W.WorkgroupId ");
                sql.Append("FROM Resources R with(nolock) ");
                sql.Append("INNER JOIN ResourceRole RR with(nolock) ON R.ResourceId = RR.ResourceId  ");
                sql.Append("INNER JOIN RoleFeature RF with(nolock) ON RR.RoleId = RF.RoleId AND RF.FeatureCode IN ('MP','MAP','MDP') ");
                sql.Append("INNER JOIN WorkGroupMember WM with(nolock) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0x0 ");
                sql.Append("INNER JOIN WorkGroup W with(nolock) ON W.WorkgroupId = WM.WorkgroupID ");
                sql.Append("WHERE R.Deleted = 0x0 AND R.ResourceType in ('E','N') ");
                sql.Append("AND ((R.Name IS NOT NULL AND r.Name LIKE @SearchString + '%' ESCAPE '|') ");
                sql.Append("      OR (R.AlternateName IS NOT NULL  ");
                sql.Append("          AND R.AlternateName LIKE @SearchString + '%' ESCAPE '|')) ) AS tbl ");
                // The sort runs on the derived table tbl, so TOP takes the first rows in name
                // order across both branches combined.
                sql.Append(" ORDER BY Name, AlternateName");

            }
            else if (criteria.TypeOfManager == 2)
            {
                // Sales Reps
                sql.Append("SELECT TOP ( @MaxRecords + 1 ) * ");
                sql.Append("FROM (SELECT DISTINCT R.ResourceId as ResourceId, r.FullName as Name, ");
                sql.Append("            R.AlternateName as AlternateName, W.Name AS WGName, W.AlternateName AS WGAName, W.WorkgroupId ");
                sql.Append("FROM Resources R with(nolock) ");
                sql.Append("INNER JOIN ResourceFeature RF with(nolock) ON R.ResourceId = RF.ResourceId AND RF.FeatureCode in ('MOP','COP','MAO', 'MDO') ");
                sql.Append("INNER JOIN WorkGroupMember WM with(nolock) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0x0 ");
                sql.Append("INNER JOIN WorkGroup W with(nolock) ON W.WorkgroupId = WM.WorkgroupID ");
                // CROSS APPLY drops any resource for which the function returns no row, and the
                // WHERE clause then keeps only rows with Accessible = 0x1.
                sql.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId ,'{00000000-0000-0000-0000-000000000000}') f   ");
                sql.Append("WHERE R.Deleted = 0x0 AND R.ResourceType in ('E','N') AND f.Accessible = 0x1 ");
                sql.Append("AND ((R.Name IS NOT NULL AND r.Name LIKE @SearchString + '%' ESCAPE '|') ");
                sql.Append("      OR (R.AlternateName IS NOT NULL AND R.AlternateName LIKE @SearchString + '%' ESCAPE '|')) ");

                sql.Append(" UNION ");

                sql.Append(" SELECT DISTINCT R.ResourceId as ResourceId, r.FullName as Name, ");
                sql.Append("            R.AlternateName, W.Name, W.AlternateName, W.WorkgroupId ");
                sql.Append("FROM Resources R with (nolock) ");
                sql.Append("INNER JOIN ResourceRole RR with(nolock) ON R.ResourceId = RR.ResourceId  ");
                // Role-based grants for the same sales codes, filtered by the same access check,
                // deletion flag, resource type and name prefix as the first branch.
                sql.Append("INNER JOIN RoleFeature RF with(nolock) ON RR.RoleId = RF.RoleId AND RF.FeatureCode in ('MOP','COP','MAO', 'MDO') ");
                sql.Append("INNER JOIN WorkGroupMember WM with(nolock) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0x0 ");
                sql.Append("INNER JOIN WorkGroup W with(nolock) ON W.WorkgroupId = WM.WorkgroupID ");
                sql.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId ,'{00000000-0000-0000-0000-000000000000}') f   ");
                sql.Append("WHERE R.Deleted = 0x0 AND R.ResourceType in ('E','N') AND f.Accessible = 0x1 ");
                sql.Append("AND ((R.Name IS NOT NULL AND r.Name LIKE @SearchString + '%' ESCAPE '|') ");
                sql.Append("      OR (R.AlternateName IS NOT NULL AND R.AlternateName LIKE @SearchString + '%' ESCAPE '|')) ) AS tbl ");
                sql.Append(" ORDER BY Name, AlternateName");
            }

            // create the parameterized command
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // Parameters bind by name, so these three serve whichever query text was built. A
                // null search string makes @SearchString + '%' null under SQL Server's default
                // null concatenation, so no LIKE matches and the list comes back empty.
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, serverSettings.AlternateNameSeparator);
                // Passed as Int32; the SQL adds one to it inside TOP.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // A resource in several current workgroups appears once per workgroup, so
                        // the same Guid can be added more than once.
                        Add(new NameValuePair(dr.GetGuid("ResourceId"), dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Criteria and Sub Classes

        /// <summary>
        /// Criteria for the single-resource lookup; its type alone steers the data portal to the
        /// first DataPortal_Fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetManagerByResourceId : CPCriteriaBase<CriteriaGetManagerByResourceId>
        {
            /// <summary>
            /// Registered CSLA property, so the value travels with the criteria through the data
            /// portal; LoadProperty stores it without authorization or rule checks.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            /// <summary>
            /// Parameterless constructor that CSLA can use to create the object when deserializing
            /// it.
            /// </summary>
            internal CriteriaGetManagerByResourceId() { }
            internal CriteriaGetManagerByResourceId(Guid resourceId)
            {
                ResourceId = resourceId;
            }
        }


        /// <summary>
        /// Criteria for the three prefix searches: SearchString is the prefix, MaxRecords is the
        /// limit before the extra row, and TypeOfManager (0, 1 or 2) picks the query text.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetManagersByInputLetter : CPCriteriaBase<CriteriaGetManagersByInputLetter>
        {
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

            public static readonly PropertyInfo<int> TypeOfManagerProperty = RegisterProperty<int>(c => c.TypeOfManager);
            internal int TypeOfManager
            {
                get { return ReadProperty(TypeOfManagerProperty); }
                set { LoadProperty(TypeOfManagerProperty, value); }
            }

            internal CriteriaGetManagersByInputLetter() { }
            /// <summary>
            /// Values are stored as given, with no checks; range handling for MaxRecords and null
            /// handling for SearchString happen only in the SQL.
            /// </summary>
            internal CriteriaGetManagersByInputLetter(string searchString, int maxRecords, int typeOfManager)
            {
                SearchString = searchString;
                MaxRecords = maxRecords;
                TypeOfManager = typeOfManager;
            }
        }

        #endregion

        #endregion
    }
}
