/*
 * Loads a read-only list of project id and name pairs for one engagement, keeping only projects
 * where the given resource is a manager, a co-manager or holds a non-deleted task assignment, and
 * which have no non-deleted budget yet. The static factory wraps both ids in a criteria object and
 * hands it to the CSLA data portal, which calls DataPortal_Fetch with it. That method builds the
 * SQL text, binds the two ids and the server's name separator, and adds one pair per row in name
 * order. It reads the server settings from the global context, so they must be stored there before
 * a fetch.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [System.Serializable]
    public class BudgetProjectsNameValueList : CPNameValueListBase<System.Guid, string>
    {
        #region " Enums "

        #endregion

        #region " Properties "

        #endregion

        #region " Factory Methods "

        /// <summary>
        /// The data portal creates the list instance and picks the DataPortal_Fetch overload whose
        /// parameter type matches this criteria object.
        /// </summary>
        public static BudgetProjectsNameValueList GetBudgetProjects(System.Guid engagemendId, System.Guid resourceId)
        {
            return DataPortal.Fetch<BudgetProjectsNameValueList>(new CriteriaGetBudgetProjects(engagemendId, resourceId));
        }
        #endregion

        #region " Data Access "

        /// <summary>
        /// Carries the two ids across the data portal, which is why it is serializable.
        /// </summary>
        [System.Serializable]
        protected internal class CriteriaGetBudgetProjects : CPCriteriaBase<CriteriaGetBudgetProjects>
        {
            internal CriteriaGetBudgetProjects()
            {
            }

            internal CriteriaGetBudgetProjects(System.Guid EngagementId, System.Guid ResourceId)
            {
                this.EngagementId = EngagementId;
                this.ResourceId = ResourceId;
            }

            /// <summary>
            /// Managed properties registered with CSLA; LoadProperty stores the value without
            /// running authorization or business rules.
            /// </summary>
            internal static PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            internal System.Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
        }

        protected void DataPortal_Fetch(BudgetProjectsNameValueList.CriteriaGetBudgetProjects criteria)
        {
            // Notifications are switched off and the list unlocked so Add is allowed during the
            // load; the two lines at the end restore both, and the pairs must stay matched.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            // A missing entry leaves server null, and reading its separator when binding @NameSep
            // then throws; an entry of another type makes this cast throw.
            ServerSettingsInfo server = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase myDB = CPUtilities.CreateDatabase();

            System.Text.StringBuilder myQueryStr = new System.Text.StringBuilder();
            myQueryStr.Append("SELECT  DISTINCT p.ProjectId, ");
            myQueryStr.Append("                CASE  ");
            // Example: Name "Alpha", AlternateName " A1" and separator " - " give "Alpha - A1"; a
            // blank AlternateName or an empty separator gives just "Alpha".
            myQueryStr.Append("                  WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 AND @NameSep <> '' ");
            myQueryStr.Append("                  THEN p.Name + @NameSep + Ltrim(p.AlternateName) ");
            myQueryStr.Append("                  ELSE p.Name ");
            myQueryStr.Append("                END AS Name ");
            myQueryStr.Append("From Project p WITH (NOLOCK) WHERE ");
            myQueryStr.Append("p.Engagementid=@EngagementId AND p.Deleted=0x0 AND ");
            // The three EXISTS tests sit inside one parenthesized group, so the engagement and
            // deleted filters apply whichever one matches.
            myQueryStr.Append("((exists (Select top 1 1 FROM Managemember mm WITH (NOLOCK) WHERE p.ProjectId=mm.ProjectId and mm.ResourceId =@ResourceId)) ");
            myQueryStr.Append("OR (exists (Select top 1 1 FROM ComanageMember cmm WITH (NOLOCK) WHERE p.ProjectId=cmm.ProjectId and cmm.ResourceId=@ResourceId)) ");
            myQueryStr.Append("OR (exists (Select top 1 deleted FROM TaskAssignment ta  WITH (NOLOCK) WHERE  p.ProjectId=ta.ProjectId and ta.Deleted=0x0 AND ta.ResourceId=@ResourceId))) ");
            // Drops any project that already has a non-deleted budget row.
            myQueryStr.Append(" AND NOT exists (Select top 1 1 From Budget bu WITH (NOLOCK) Where p.ProjectId= ISNULL(bu.ProjectId,'{00000000-0000-0000-0000-000000000000}') and bu.deleted=0x0) ");
            myQueryStr.Append("ORDER BY Name ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(myDB, myQueryStr.ToString()))
            {
                myDB.AddInParameter(dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);
                myDB.AddInParameter(dbCommand, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);
                myDB.AddInParameter(dbCommand, "@NameSep", System.Data.DbType.String, server.AlternateNameSeparator);

                using (CPSafeDataReader dr = new CPSafeDataReader(myDB.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // DISTINCT runs over ProjectId and a name derived from the same row, so
                        // each project is added once, keyed by its id.
                        this.Add(new NameValueListBase<System.Guid, string>.NameValuePair(dr.GetGuid("ProjectId"), dr.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
