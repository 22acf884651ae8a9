/*
 * Loads read-only lists of resources, each keyed by resource Guid, with a value holding the id,
 * name and alternate name, for several lookups: a resource and an engagement, a resource and an
 * optional manager, candidate time and expense approvers filtered by a name pattern, and resources
 * for an engagement. Each public static factory wraps its arguments in a nested criteria object
 * and hands it to the CSLA data portal. The portal calls the DataPortal_Fetch overload whose
 * parameter type matches that criteria. Every fetch runs in the same order: silence list events,
 * unlock the list, build and run a command, add one pair per row, then lock the list and restore
 * events.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
 
 
namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// The base class arguments fix the key type as Guid and the value type as ResourceResult;
	/// every fetch stores a row's resource id both as the key and inside the value.
	/// </summary>
	[Serializable]
    public class EngagementPreferredResourceNameValueList : CPNameValueListBase<Guid, EngagementPreferredResourceNameValueList.ResourceResult>
	{

        #region Public Static Methods


        public static EngagementPreferredResourceNameValueList GetEngagementPreferredResourcesByResourceId(Guid resourceId, Guid? entityId)
        {
            // DataPortal.Fetch chooses the DataPortal_Fetch overload by the criteria's type, so a
            // new query needs both a new criteria class and a matching overload.
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaPreferredResources(resourceId, entityId));
        }

        /// <summary>
        /// Returns the resource and, when managerId has a value, the manager as well; without a
        /// manager the list holds at most the one resource.
        /// </summary>
        public static EngagementPreferredResourceNameValueList GetEngagementPreferredResourceByResourceId(Guid resourceId, Guid? managerId)
        {
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaPreferredResource(resourceId, managerId));
        }

        /// <summary>
        /// searchString is used directly in a LIKE with '|' as the escape character, so the caller
        /// supplies any % or _ wildcards and must prefix literal ones with '|'; for example "Sm%"
        /// matches names starting with Sm.
        /// </summary>
        public static EngagementPreferredResourceNameValueList GetEngagementTimeApproval(string searchString, Guid engagementId)
        {
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaEngTimeApproval(searchString, engagementId));
        }

        /// <summary>
        /// Uses the same filter as GetEngagementTimeApproval, except for which of the engagement's
        /// delegated approver columns is excluded.
        /// </summary>
        public static EngagementPreferredResourceNameValueList GetEngagementAltTimeApproval(string searchString, Guid engagementId)
        {
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaEngAltTimeApproval(searchString, engagementId));
        }

        /// <summary>
        /// Builds the candidate list the same way as the time approver lookups, but requires
        /// feature code 'EA' instead of 'TA'.
        /// </summary>
        public static EngagementPreferredResourceNameValueList GetEngagementExpApproval(string searchString, Guid engagementId)
        {
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaEngExpApproval(searchString, engagementId));
        }

        /// <summary>
        /// Differs from GetEngagementExpApproval only in which delegated approver column is
        /// excluded.
        /// </summary>
        public static EngagementPreferredResourceNameValueList GetEngagementAltExpApproval(string searchString, Guid engagementId)
        {
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaEngAltExpApproval(searchString, engagementId));
        }

        /// <summary>
        /// A null engagementId yields only the feature-based resources; with a value, the query
        /// also adds the engagement's billing manager and creator, provided they pass the same
        /// feature check.
        /// </summary>
        public static EngagementPreferredResourceNameValueList GetResourcesForEng(Guid? engagementId)
        {
            return DataPortal.Fetch<EngagementPreferredResourceNameValueList>(new CriteriaResourcesForEng(engagementId));
        }
        #endregion

        #region Private Fetch



        /// <summary>
        /// Fetch through a stored procedure; rows are read by the column names ResourceId,
        /// ResourceName and AltResourceName, so the procedure must return those names.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaPreferredResources criteria)
        {
            // Turning events off while rows are added keeps listeners from being notified once per
            // Add.
            this.RaiseListChangedEvents = false;
            // Outside a fetch the list is read-only, so it is unlocked here to let Add succeed
            // below; it is locked again at the end.
            this.IsReadOnly = false;
            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            // The using blocks dispose both the command and the reader, including when no row
            // comes back.
            using (DbCommand procCommand = CPUtilities.GetStoredProcCommand(appProgDb, "GetEngAccessPreferredResource"))
            {
                appProgDb.AddInParameter(procCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                appProgDb.AddInParameter(procCommand, "@EngagementId", DbType.Guid, criteria.EntityId);

                // An empty result set leaves the list empty and raises nothing.
                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        // One ResourceId column feeds both the key and the value, so looking up an
                        // entry by key returns a result carrying that same id.
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult( dr.GetGuid("ResourceId"), dr.GetString("ResourceName"), dr.GetString("AltResourceName"))));
                    }
                }
            }

            // Flags are restored in reverse order, lock first and then events, so listeners only
            // see the finished read-only list.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds one SELECT over Resources, or two joined by UNION, depending on whether ManagerId
        /// has a value.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaPreferredResource criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            // This query returns the columns Name and AlternateName, unlike the stored procedure's
            // names, so the reader below asks for these names.
            var sqlSelect = new StringBuilder();
            sqlSelect.Append("SELECT R.ResourceId, R.Name, R.AlternateName ");
            sqlSelect.Append("FROM Resources R WITH (NOLOCK) ");
            sqlSelect.Append("WHERE r.ResourceId=@ResourceId ");
            // UNION removes duplicate rows, so if the manager id equals the resource id the list
            // gets one entry, not two.
            if (criteria.ManagerId.HasValue)
            {
                sqlSelect.Append("UNION ");
                sqlSelect.Append("SELECT R.ResourceId, R.Name, R.AlternateName ");
                sqlSelect.Append("FROM Resources R WITH (NOLOCK) ");
                sqlSelect.Append("WHERE r.ResourceId=@managerId ");
            }

            using (DbCommand procCommand = CPUtilities.GetSqlStringCommand(appProgDb, sqlSelect.ToString()))
            {
                appProgDb.AddInParameter(procCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

                // @managerId is bound only when the SQL refers to it, so this condition must stay
                // the same as the one that appended the second SELECT.
                if (criteria.ManagerId.HasValue)
                {
                    appProgDb.AddInParameter(procCommand, "@managerId", DbType.Guid, criteria.ManagerId);
                }

                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        // No ORDER BY is appended, so the server decides the row order.
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Returns employees (ResourceType 'E') who have a current workgroup membership, are not
        /// deleted, and hold feature 'TA' through a role or directly, and whose name or alternate
        /// name matches the pattern.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaEngTimeApproval criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            StringBuilder sqlSelect = new StringBuilder();
            // The comma join with WorkgroupMember can return one row per membership; DISTINCT
            // collapses these to one row per resource so no key repeats.
            sqlSelect.Append("SELECT DISTINCT r.ResourceId, r.Name, r.AlternateName FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
            sqlSelect.Append("wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
            sqlSelect.Append("WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'TA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId=rr.ResourceId and rr.FeatureCode = 'TA')) ");
            // The same pattern is tested against both name columns, so a match on either one is
            // enough.
            sqlSelect.Append("AND (r.Name like @searchString ESCAPE '|'  OR ");
            sqlSelect.Append("r.AlternateName like @searchString ESCAPE '|') ");
            // Excludes this engagement's DelegateAltTimeApproverId only when
            // AltTimeApproverDelegated is set; when the flag is clear the subquery returns no rows
            // and nobody is excluded.
            sqlSelect.Append("and r.Resourceid not in (select DelegateAltTimeApproverId ");
            sqlSelect.Append("from Engagement where EngagementID = @EngagementId ");
            sqlSelect.Append("and AltTimeApproverDelegated = 0x1) ");
            // Rows are added in read order, so the list keeps this name-then-alternate-name sort.
            sqlSelect.Append("ORDER BY r.Name, r.AlternateName");

            using (DbCommand procCommand = CPUtilities.GetSqlStringCommand(appProgDb, sqlSelect.ToString()))
            {
                // The pattern is bound as a parameter rather than spliced into the SQL text.
                appProgDb.AddInParameter(procCommand, "@searchString", System.Data.DbType.String, criteria.SearchString);
                appProgDb.AddInParameter(procCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Same query as the CriteriaEngTimeApproval fetch, except for the exclusion clause.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaEngAltTimeApproval criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            StringBuilder sqlSelect = new StringBuilder();
            sqlSelect.Append("SELECT DISTINCT r.ResourceId, r.Name, r.AlternateName FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
            sqlSelect.Append("wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
            sqlSelect.Append("WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'TA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId=rr.ResourceId and rr.FeatureCode = 'TA')) ");
            sqlSelect.Append("AND (r.Name like @searchString ESCAPE '|'  OR ");
            sqlSelect.Append("r.AlternateName like @searchString ESCAPE '|') ");
            // Here the excluded resource is DelegateTimeApproverId, gated on
            // TimeApprovalDelegated.
            sqlSelect.Append("and r.Resourceid not in (select DelegateTimeApproverId ");
            sqlSelect.Append("from Engagement where EngagementID = @EngagementId ");
            sqlSelect.Append("and TimeApprovalDelegated = 0x1) ");
            sqlSelect.Append("ORDER BY r.Name, r.AlternateName");

            using (DbCommand procCommand = CPUtilities.GetSqlStringCommand(appProgDb, sqlSelect.ToString()))
            {
                appProgDb.AddInParameter(procCommand, "@searchString", System.Data.DbType.String, criteria.SearchString);
                appProgDb.AddInParameter(procCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Expense version of the time approver queries; it requires feature 'EA' through a role or
        /// directly.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaEngExpApproval criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            StringBuilder sqlSelect = new StringBuilder();
            sqlSelect.Append("SELECT DISTINCT r.ResourceId, r.Name, r.AlternateName FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
            sqlSelect.Append("wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
            sqlSelect.Append("WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'EA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId = rr.ResourceId and rr.FeatureCode = 'EA')) ");
            sqlSelect.Append("AND (r.Name like @searchString ESCAPE '|'  OR  r.AlternateName like @searchString ESCAPE '|') ");
            // Excludes the engagement's DelegateAltExpenseApproverid when ExpenseApprovalDelegated
            // is set.
            sqlSelect.Append("and r.Resourceid not in (select DelegateAltExpenseApproverid ");
            sqlSelect.Append("from Engagement where EngagementID = @EngagementId ");
            sqlSelect.Append("and ExpenseApprovalDelegated = 0x1) ");
            // The fragments are joined with no separator, so each one relies on its own leading or
            // trailing space; this one supplies a leading space before ORDER BY.
            sqlSelect.Append(" ORDER BY r.Name, r.AlternateName");

            using (DbCommand procCommand = CPUtilities.GetSqlStringCommand(appProgDb, sqlSelect.ToString()))
            {
                appProgDb.AddInParameter(procCommand, "@searchString", System.Data.DbType.String, criteria.SearchString);
                appProgDb.AddInParameter(procCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Same as the CriteriaEngExpApproval fetch, except for the excluded column.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaEngAltExpApproval criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            StringBuilder sqlSelect = new StringBuilder();
            sqlSelect.Append("SELECT DISTINCT r.ResourceId, r.Name, r.AlternateName FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
            sqlSelect.Append("wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
            sqlSelect.Append("WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'EA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId = rr.ResourceId and rr.FeatureCode = 'EA')) ");
            sqlSelect.Append("AND (r.Name like @searchString ESCAPE '|'  OR r.AlternateName like @searchString ESCAPE '|') ");
            // Excludes DelegateExpenseApproverid, gated on the same ExpenseApprovalDelegated flag
            // used by the other expense query.
            sqlSelect.Append("and r.Resourceid not in (select DelegateExpenseApproverid ");
            sqlSelect.Append("from Engagement where EngagementID = @EngagementId ");
            sqlSelect.Append("and ExpenseApprovalDelegated = 0x1) ");
            sqlSelect.Append("ORDER BY r.Name, r.AlternateName ");

            using (DbCommand procCommand = CPUtilities.GetSqlStringCommand(appProgDb, sqlSelect.ToString()))
            {
                appProgDb.AddInParameter(procCommand, "@searchString", System.Data.DbType.String, criteria.SearchString);
                appProgDb.AddInParameter(procCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }


        /// <summary>
        /// The columns are aliased resourceid, resourcename and altresourcename so every UNION
        /// branch returns the same names, which the reader below requests.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaResourcesForEng criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase appProgDb = CPUtilities.CreateDatabase();

            StringBuilder sqlSelect = new StringBuilder();

            // The first branch always runs: any resource that dbo.Ft_getresourcesbyfeatures
            // returns for 'CE', 'VE' or 'ME'.
            sqlSelect.Append("SELECT r.resourceid AS resourceid, ");
            sqlSelect.Append("       r.name AS resourcename, ");
            sqlSelect.Append("       r.alternatename AS altresourcename ");
            sqlSelect.Append("FROM   resources r WITH (NOLOCK) ");
            sqlSelect.Append("WHERE  resourceid IN (SELECT resourceid ");
            sqlSelect.Append("                      FROM   dbo.Ft_getresourcesbyfeatures('CE') ");
            sqlSelect.Append("                      UNION  ");
            sqlSelect.Append("                      SELECT resourceid ");
            sqlSelect.Append("                      FROM   dbo.Ft_getresourcesbyfeatures('VE') ");
            sqlSelect.Append("                      UNION  ");
            sqlSelect.Append("                      SELECT resourceid ");
            sqlSelect.Append("                      FROM   dbo.Ft_getresourcesbyfeatures('ME')) ");
            // Only when an engagement is given are two more branches added, one for the
            // engagement's billing manager and one for its creator; each must still appear in the
            // same feature set.
            if (criteria.EngagementId != null)
            {
                sqlSelect.Append("UNION  ");
                sqlSelect.Append("SELECT r.resourceid AS resourceid, ");
                sqlSelect.Append("       r.name AS resourcename, ");
                sqlSelect.Append("       r.alternatename AS altresourcename ");
                sqlSelect.Append("FROM   resources r WITH (NOLOCK) ");
                // The CROSS JOIN is narrowed by the engagementid condition to one engagement, so
                // each branch adds at most the one matching resource.
                sqlSelect.Append("       CROSS JOIN engagement e WITH (NOLOCK) ");
                sqlSelect.Append("WHERE  e.billingmanagerid = r.resourceid ");
                sqlSelect.Append("       AND e.engagementid = @EngagementId ");
                sqlSelect.Append("       AND r.resourceid IN (SELECT resourceid ");
                sqlSelect.Append("                            FROM   dbo.Ft_getresourcesbyfeatures('CE') ");
                sqlSelect.Append("                            UNION  ");
                sqlSelect.Append("                            SELECT resourceid ");
                sqlSelect.Append("                            FROM   dbo.Ft_getresourcesbyfeatures('VE') ");
                sqlSelect.Append("                            UNION  ");
                sqlSelect.Append("                            SELECT resourceid ");
                sqlSelect.Append("                            FROM   dbo.Ft_getresourcesbyfeatures('ME')) ");
                sqlSelect.Append("UNION  ");
                sqlSelect.Append("SELECT r.resourceid AS resourceid, ");
                sqlSelect.Append("       r.name AS resourcename, ");
                sqlSelect.Append("       r.alternatename AS altresourcename ");
                sqlSelect.Append("FROM   resources r WITH (NOLOCK) ");
                sqlSelect.Append("       CROSS JOIN engagement e WITH (NOLOCK) ");
                // Each added branch repeats the feature filter, so it can only return resources
                // the first branch already returns, and UNION drops the repeats.
                sqlSelect.Append("WHERE  e.createdby = r.resourceid ");
                sqlSelect.Append("       AND e.engagementid = @EngagementId ");
                sqlSelect.Append("       AND r.resourceid IN (SELECT resourceid ");
                sqlSelect.Append("                            FROM   dbo.Ft_getresourcesbyfeatures('CE') ");
                sqlSelect.Append("                            UNION  ");
                sqlSelect.Append("                            SELECT resourceid ");
                sqlSelect.Append("                            FROM   dbo.Ft_getresourcesbyfeatures('VE') ");
                sqlSelect.Append("                            UNION  ");
                sqlSelect.Append("                            SELECT resourceid ");
                sqlSelect.Append("                            FROM   dbo.Ft_getresourcesbyfeatures('ME')) ");
                // ORDER BY is appended only in the engagement case, so without an engagement the
                // rows come back in server order.
                sqlSelect.Append("ORDER BY ResourceName, ");
                sqlSelect.Append("         AltResourceName");
            }
               
            using (DbCommand procCommand = CPUtilities.GetSqlStringCommand(appProgDb, sqlSelect.ToString()))
            {
                // The parameter is bound only when the SQL text contains @EngagementId, matching
                // the condition that appended those branches.
                if (criteria.EngagementId != null)
                {
                    appProgDb.AddInParameter(procCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
                }

                using (CPSafeDataReader dr = new CPSafeDataReader(appProgDb.ExecuteReader(procCommand)))
                {
                    while (dr.Read())
                    {
                        // Names are read by the aliases resourcename and altresourcename, not by
                        // the underlying column names.
                        this.Add(new NameValuePair(
                            dr.GetGuid("ResourceId"),
                            new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("resourcename"), dr.GetString("altresourcename"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion



        #region Criteria

        /// <summary>
        /// Carries the resource id and the optional engagement id to the stored procedure fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaPreferredResources : CPCriteriaBase<CriteriaPreferredResources>
        {
            /// <summary>
            /// Registering the property with CSLA lets the value travel with the criteria through
            /// the data portal; ReadProperty and LoadProperty reach the field without authorization
            /// or rule checks.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid?> EntityIdProperty = RegisterProperty<Guid?>(c => c.EntityId);
            internal Guid? EntityId
            {
                get { return ReadProperty(EntityIdProperty); }
                set { LoadProperty(EntityIdProperty, value); }
            }

            /// <summary>
            /// Parameterless constructor for the framework to use when it recreates the criteria;
            /// the factory methods use the two-argument constructor.
            /// </summary>
            internal CriteriaPreferredResources() { }

            internal CriteriaPreferredResources(Guid resourceId, Guid? entityId)
            {
                ResourceId = resourceId;
                EntityId = entityId;
            }
        }

        /// <summary>
        /// ManagerId is nullable, and whether it has a value decides if the fetch adds the second
        /// SELECT.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaPreferredResource : CPCriteriaBase<CriteriaPreferredResource>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// A null ManagerId means the manager branch and its parameter are both left out.
            /// </summary>
            public static readonly PropertyInfo<Guid?> ManagerIdProperty = RegisterProperty<Guid?>(c => c.ManagerId);
            internal Guid? ManagerId
            {
                get { return ReadProperty(ManagerIdProperty); }
                set { LoadProperty(ManagerIdProperty, value); }
            }

            internal CriteriaPreferredResource() { }

            internal CriteriaPreferredResource(Guid resourceId, Guid? managerId)
            {
                ResourceId = resourceId;
                ManagerId = managerId;
            }
        }

        /// <summary>
        /// The four approver criteria classes have the same shape, a search string and an
        /// engagement id; their distinct types let DataPortal.Fetch route each one to a different
        /// fetch overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaEngTimeApproval : CPCriteriaBase<CriteriaEngTimeApproval>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// EngagementId is non-nullable here, unlike in CriteriaResourcesForEng, so these
            /// queries always bind a value.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal CriteriaEngTimeApproval() { }

            internal CriteriaEngTimeApproval(string searchString, Guid engagementId)
            {
                SearchString = searchString;
                EngagementId = engagementId;
            }
        }

        /// <summary>
        /// Routes to the fetch that excludes DelegateTimeApproverId.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaEngAltTimeApproval : CPCriteriaBase<CriteriaEngAltTimeApproval>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal CriteriaEngAltTimeApproval() { }

            internal CriteriaEngAltTimeApproval(string searchString, Guid engagementId)
            {
                SearchString = searchString;
                EngagementId = engagementId;
            }
        }

        /// <summary>
        /// Routes to the first 'EA' fetch, which excludes DelegateAltExpenseApproverid.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaEngExpApproval : CPCriteriaBase<CriteriaEngExpApproval>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal CriteriaEngExpApproval() { }

            internal CriteriaEngExpApproval(string searchString, Guid engagementId)
            {
                SearchString = searchString;
                EngagementId = engagementId;
            }
        }

        /// <summary>
        /// Routes to the second 'EA' fetch, which excludes DelegateExpenseApproverid.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaEngAltExpApproval : CPCriteriaBase<CriteriaEngAltExpApproval>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal CriteriaEngAltExpApproval() { }

            internal CriteriaEngAltExpApproval(string searchString, Guid engagementId)
            {
                SearchString = searchString;
                EngagementId = engagementId;
            }
        }


            

        /// <summary>
        /// The engagement id is nullable; null leaves out both the engagement branches and the
        /// parameter.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaResourcesForEng : CPCriteriaBase<CriteriaResourcesForEng>
        {
            public static readonly PropertyInfo<Guid?> EngagementIdProperty = RegisterProperty<Guid?>(c => c.EngagementId);
            internal Guid? EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal CriteriaResourcesForEng() { }

            internal CriteriaResourcesForEng(Guid? engagementId)
            {
                EngagementId = engagementId;
            }
        }

        #endregion

        #region Results lists

        /// <summary>
        /// The value stored under each key; its properties have public setters, so a caller can
        /// change an item's fields even though the list itself is read-only.
        /// </summary>
        [Serializable]
        public class ResourceResult
        {
            public Guid ResourceId { get; set; }
            public string Name { get; set; }
            public string AltName { get; set; }

            /// <summary>
            /// Every fetch calls this constructor, passing the id, the name and the alternate name
            /// in that order.
            /// </summary>
            public ResourceResult(Guid resId, string resName, string resAltName)
            {
                ResourceId = resId;
                Name = resName;
                AltName = resAltName;
            }
        }

        #endregion
    }
     
} 
