using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a System.Collections.Generic.IList&lt;T&gt; of Feature Category
    /// objects.
    /// </summary>
    [Serializable()]
    public class FeatureNameValueList : CPNameValueListBase<string, FeatureNameValueList.FeatureResult>
    {
        #region Factory Methods

        /// <summary>
        /// Returns all features 
        /// </summary>
        public static FeatureNameValueList GetFeatures()
        {
            // Runs the parameterless fetch, which lists every feature in every category with its
            // feature and category names, ordered by category name and then feature name.
            return DataPortal.Fetch<FeatureNameValueList>();
        }

        /// <summary>
        /// Returns the resource features. 
        /// </summary>
        /// <param name="resourceId">The resource id</param>
        public static FeatureNameValueList GetResourceFeatures(System.Guid resourceId)
        {
            // Only the feature codes held directly by the resource are loaded; the feature and
            // category names in each result are left empty.
            return DataPortal.Fetch<FeatureNameValueList>(new CriteriaGetResourceFeatures(resourceId));
        }

        /// <summary>
        /// Returns the resource role features. 
        /// </summary>
        /// <param name="resourceId">The resource id</param>
        public static FeatureNameValueList GetResourceRoleFeatures(System.Guid resourceId)
        {
            // Features reach the resource only through its roles here, so features held directly
            // by the resource are not included.
            return DataPortal.Fetch<FeatureNameValueList>(new CriteriaGetResourceRoleFeatures(resourceId));
        }

        /// <summary>
        /// Returns features for the specified roles. 
        /// </summary>
        /// <param name="roleIds">List of role ids.</param>
        public static FeatureNameValueList GetRolesFeatures(string roleIds)
        {
            // roleIds is a comma-separated list of role Guids, which may be wrapped in single
            // quotes; entries that do not parse as a Guid are skipped without any error.
            return DataPortal.Fetch<FeatureNameValueList>(new CriteriaGetRolesFeatures(roleIds));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // turn off list-changed events
            RaiseListChangedEvents = false;
            // temporarily allow changes
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();
            // DISTINCT applies to the code and both names together, so a feature filed under two
            // categories still comes back twice, once per category, with the same key.
            sb.Append("SELECT DISTINCT c.FeatureCode, fd.Name as fName, cd.Name as cName ");
            sb.Append("FROM CategoryFeature c with(nolock) ");
            sb.Append("INNER JOIN CategoryDescription cd with(nolock) ON cd.CategoryCode = c.CategoryCode ");
            sb.Append("INNER JOIN FeatureDescription fd with(nolock) ON c.FeatureCode = fd.FeatureCode ");
            sb.Append("ORDER BY cd.Name, fd.Name ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The feature code is used both as the key and inside the result, so
                        // callers can look a feature up by code and still read its names from the
                        // value.
                        Add(new NameValuePair(dr.GetString("FeatureCode"), new FeatureResult(dr.GetString("FeatureCode"), dr.GetString("fName"), dr.GetString("cName"))));
                    }
                }
            }

            // allow change notification
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetResourceFeatures criteria)
        {
            // turn off list-changed events
            RaiseListChangedEvents = false;
            // temporarily allow changes
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();
            sb.Append("SELECT DISTINCT FeatureCode  ");
            sb.Append("FROM ResourceFeature with(nolock) ");
            sb.Append("WHERE ResourceId = @ResourceId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Only the code is selected, so both descriptions are set to empty
                        // strings; callers must not expect names from this list.
                        Add(new NameValuePair(dr.GetString("FeatureCode"), new FeatureResult(dr.GetString("FeatureCode"), string.Empty, string.Empty)));
                    }
                }
            }

            // allow change notification
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetResourceRoleFeatures criteria)
        {
            // turn off list-changed events
            RaiseListChangedEvents = false;
            // temporarily allow changes
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();
            sb.Append("SELECT DISTINCT f.FeatureCode ");
            sb.Append("FROM RoleFeature f with(nolock) ");
            // The resource filter sits in the join condition rather than a WHERE clause; for an
            // inner join the rows returned are the same either way.
            sb.Append("INNER JOIN ResourceRole r with(nolock) ON r.RoleId= f.RoleId AND r.ResourceId = @ResourceId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("FeatureCode"), new FeatureResult(dr.GetString("FeatureCode"), string.Empty, string.Empty)));
                    }
                }
            }

            // allow change notification
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRolesFeatures criteria)
        {
            // turn off list-changed events
            RaiseListChangedEvents = false;
            // temporarily allow changes
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var roleIdParameters = new List<string>();
            var roleIdValues = new List<Guid>();
            // A null RoleIds is treated as an empty string, which splits into a single empty entry
            // that fails to parse and is skipped.
            foreach (var roleId in (criteria.RoleIds ?? string.Empty).Split(','))
            {
                Guid parsedRoleId;
                // Spaces and surrounding single quotes are stripped first, so "'a', 'b'" and "a,b"
                // give the same Guids.
                if (Guid.TryParse(roleId.Trim().Trim('\''), out parsedRoleId))
                {
                    // Parameter names are numbered from the count of values already kept, so
                    // skipped entries leave no gaps: with input "x,g1,g2" the names are @RoleId0
                    // and @RoleId1.
                    roleIdParameters.Add("@RoleId" + roleIdValues.Count);
                    roleIdValues.Add(parsedRoleId);
                }
            }

            var sb = new StringBuilder();

            sb.Append("SELECT DISTINCT FeatureCode ");
            sb.Append("FROM   RoleFeature WITH (NOLOCK) ");
            // When no role id parses, the list becomes IN (NULL), which matches no row, so the
            // query runs but returns an empty list instead of raising a SQL syntax error.
            sb.Append("WHERE  RoleFeature.RoleId IN (" + (roleIdParameters.Count > 0 ? string.Join(", ", roleIdParameters) : "NULL") + ") ");
            
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // roleIdParameters and roleIdValues are filled together in the same order, so the
                // same index pairs each name with its value.
                for (int index = 0; index < roleIdValues.Count; index++)
                {
                    db.AddInParameter(cmd, roleIdParameters[index], System.Data.DbType.Guid, roleIdValues[index]);
                }

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("FeatureCode"), new FeatureResult(dr.GetString("FeatureCode"), string.Empty, string.Empty)));
                    }
                }
            }

            // allow change notification
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        /// <summary>
        /// The Feature Name Value List result classs
        /// </summary>
        [Serializable()]
        public class FeatureResult
        {            
            /// <summary>
            /// The Feature Code
            /// </summary>
            public string FeatureCode { get; set; }
            /// <summary>
            /// The Feature Description
            /// </summary>
            public string FeatureDesc { get; set; }
            /// <summary>
            /// The Category Description
            /// </summary>
            public string CategoryDesc { get; set; }
            /// <summary>
            /// The common feature result.
            /// </summary>
            public FeatureResult(string featureCode, string featureDesc, string categoryDesc)
            {
                FeatureCode = featureCode;
                FeatureDesc = featureDesc;
                CategoryDesc = categoryDesc;
            }
        }
        
        #region Criteria

        /// <summary>
        /// Criteria required to get all Resource's Features. 
        /// </summary>       
        [Serializable()]
        protected internal class CriteriaGetResourceFeatures : CPCriteriaBase<CriteriaGetResourceFeatures>
        {
            /// <summary>
            /// The Resource Id.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty =
                RegisterProperty<Guid>((Expression<Func<CriteriaGetResourceFeatures, object>>)(c => c.ResourceId));

            /// <summary>
            /// The Resource Id.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// The common criteria.
            /// </summary>
            internal CriteriaGetResourceFeatures()
            { }

            /// <summary>
            /// The criteria.
            /// </summary>
            internal CriteriaGetResourceFeatures(Guid resourceId)
            {
                ResourceId = resourceId;
            }
        }

        /// <summary>
        /// Criteria required to get all Resource's Role Features. 
        /// </summary>       
        [Serializable()]
        protected internal class CriteriaGetResourceRoleFeatures : CPCriteriaBase<CriteriaGetResourceRoleFeatures>
        {
            /// <summary>
            /// The Resource Id.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty =
                RegisterProperty<Guid>((Expression<Func<CriteriaGetResourceRoleFeatures, object>>)(c => c.ResourceId));

            /// <summary>
            /// The Resource Id.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// The common criteria.
            /// </summary>
            internal CriteriaGetResourceRoleFeatures()
            { }

            /// <summary>
            /// The criteria.
            /// </summary>
            internal CriteriaGetResourceRoleFeatures(Guid resourceId)
            {
                ResourceId = resourceId;
            }
        }

        /// <summary>
        /// Criteria required to get all Feature for Roles. 
        /// </summary>       
        [Serializable()]
        protected internal class CriteriaGetRolesFeatures : CPCriteriaBase<CriteriaGetRolesFeatures>
        {
            /// <summary>
            /// The Role Ids.
            /// </summary>
            public static readonly PropertyInfo<string> RoleIdsProperty =
                RegisterProperty<string>((Expression<Func<CriteriaGetRolesFeatures, object>>)(c => c.RoleIds));

            /// <summary>
            /// The Role Ids.
            /// </summary>
            internal string RoleIds
            {
                get { return ReadProperty(RoleIdsProperty); }
                set { LoadProperty(RoleIdsProperty, value); }
            }

            /// <summary>
            /// The common criteria.
            /// </summary>
            internal CriteriaGetRolesFeatures()
            { }

            /// <summary>
            /// The criteria.
            /// </summary>
            internal CriteriaGetRolesFeatures(string roleIds)
            {
                RoleIds = roleIds;
            }
        }
        #endregion
    }
}
