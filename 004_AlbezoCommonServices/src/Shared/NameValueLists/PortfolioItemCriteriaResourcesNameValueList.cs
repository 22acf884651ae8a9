/*
 * Lists the resources a given resource may choose as portfolio criteria, keyed by resource id and
 * ordered by name. GetList passes the id in a SingleCriteria to the data portal, and
 * DataPortal_Fetch runs a SQL query that keeps resources not flagged deleted, present in
 * managemember, and with a current membership in a work group that dbo.Ft_getaccessibleworkgroups
 * returns for the given id. Each row becomes a Result holding id, name and alternate name.
 */
using System;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class PortfolioItemCriteriaResourcesNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaResourcesNameValueList.Result>
    {
        public static PortfolioItemCriteriaResourcesNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<PortfolioItemCriteriaResourcesNameValueList>(new SingleCriteria<Guid>(resourceId));
        }

        #region Data Access
        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            this.RaiseListChangedEvents = false;
            // Add is refused on a read-only CSLA list, so the list is opened for the load and
            // sealed afterwards, with events off in between.
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder(512);
            // DISTINCT is needed because the join yields one row per qualifying membership: a
            // resource in two accessible work groups would otherwise appear twice.
            sql.AppendLine("SELECT DISTINCT r.resourceid, ");
            sql.AppendLine("                r.name, ");
            sql.AppendLine("                r.alternatename ");
            sql.AppendLine("FROM   resources r WITH (nolock) ");
            // Only current memberships (historical = 0) of resources not flagged deleted join in;
            // the deleted test sits in the ON clause, which for an inner join filters the same as
            // WHERE.
            sql.AppendLine("       JOIN workgroupmember wm WITH (nolock) ");
            sql.AppendLine("         ON r.resourceid = wm.resourceid ");
            sql.AppendLine("            AND wm.historical = 0 ");
            sql.AppendLine("            AND r.deleted = 0 ");
            // Only resources that also appear in managemember are kept.
            sql.AppendLine("WHERE  r.resourceid IN (SELECT resourceid ");
            sql.AppendLine("                        FROM   managemember) ");
            // The membership's work group must be one returned by the accessible-work-groups
            // function for @ResourceId, called with the fixed arguments shown.
            sql.AppendLine("       AND wm.workgroupid IN (SELECT DISTINCT workgroupid ");
            sql.AppendLine("                              FROM ");
            sql.AppendLine("dbo.Ft_getaccessibleworkgroups(@ResourceId, 1, 1, 0, NULL)) ");
            sql.AppendLine("ORDER  BY r.name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // The caller's id is bound as @ResourceId and used only inside the function call;
                // it is not the id of the rows returned.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // ResourceId is read for both the key and the Result, so the two always
                        // match.
                        this.Add(new NameValuePair(dr.GetGuid("ResourceId"),
                            new Result(dr.GetGuid("ResourceId"),
                                        dr.GetString("Name"),
                                        dr.GetString("AlternateName"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// One resource row; values are set once through private setters from the three-argument
        /// constructor.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public Guid ResourceId
            {
                get { return GetProperty(ResourceIdProperty); }
                private set { LoadProperty(ResourceIdProperty, value); }
            }

            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public string AlternateName
            {
                get { return GetProperty(AlternateNameProperty); }
                private set { LoadProperty(AlternateNameProperty, value); }
            }
            #endregion

            #region Constructors
            public Result()
            { }

            public Result(Guid resourceId, string name, string alternateName)
            {
                ResourceId = resourceId;
                Name = name;
                AlternateName = alternateName;
            }
            #endregion

            #region Business Methods
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(c => c.AlternateName);
            #endregion
        }
   
    }
}
