/*
 * Loads the workgroups linked to a resource into a read-only list of workgroup id to name pairs.
 * Each GetList overload hands a different criteria object to the CSLA data portal. The portal then
 * runs the DataPortal_Fetch overload whose parameter type matches that criteria. Both fetches read
 * the resource's current (non-historical) memberships, and the two-argument form can also add
 * workgroups that have access to a given portfolio. Each fetch unlocks the list, fills it from a
 * data reader and then locks it again.
 */
using System;
using System.Data;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using System.Data.Common;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Returns the workgroups a resource currently belongs to.
    /// </summary>
    [Serializable()]
    public class PortfolioPreferredWorkgroupNameValueList : CPNameValueListBase<Guid, string>
    {
        /// <summary>
        /// Gets a list with workgroup id/name pairs
        /// </summary>
        /// <param name="resourceId">Resource id</param>
        /// <returns>Workgroup list</returns>
        public static PortfolioPreferredWorkgroupNameValueList GetList(Guid resourceId)
        {
            // Wrapping the id in SingleCriteria<Guid> is what makes the portal run the first
            // DataPortal_Fetch overload below.
            return Csla.DataPortal.Fetch<PortfolioPreferredWorkgroupNameValueList>(new SingleCriteria<Guid>(resourceId));
        }

        /// <summary>
        /// Passing Guid.Empty as portfolioId gives the same rows as the one-argument overload,
        /// because the portfolio half of the query is then left out.
        /// </summary>
        public static PortfolioPreferredWorkgroupNameValueList GetList(Guid resourceId, Guid portfolioId)
        {
            return Csla.DataPortal.Fetch<PortfolioPreferredWorkgroupNameValueList>(new ResPorCriteria(resourceId, portfolioId));
        }

        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            // Muting list-changed events and lifting the read-only flag lets Add fill the list.
            // Both settings are put back once the reader has been drained.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var strSQL = new System.Text.StringBuilder(512);
            strSQL.AppendLine("SELECT w.WorkgroupId, ");
            strSQL.AppendLine("       w.Name AS WorkgroupName  ");
            strSQL.AppendLine("FROM   WorkgroupMember wm WITH (NOLOCK) ");
            strSQL.AppendLine("       INNER JOIN Workgroup w WITH (NOLOCK) ON wm.WorkgroupId = w.WorkgroupId ");
            strSQL.AppendLine("WHERE  wm.ResourceId = @ResourceId ");
            // Historical = 0x0 keeps only current memberships, so rows flagged as historical are
            // excluded.
            strSQL.AppendLine("       AND wm.Historical = 0x0 ");

            using (var command = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                db.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, criteria.Value);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // Rows are added in reader order. The query has no ORDER BY, so the order
                        // is whatever the database returns.
                        Add(new NameValuePair(reader.GetGuid("WorkgroupId"), reader.GetString("WorkgroupName")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(ResPorCriteria criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var strSQL = new System.Text.StringBuilder(512);
            strSQL.AppendLine("SELECT w.WorkgroupId, ");
            strSQL.AppendLine("       w.Name AS WorkgroupName  ");
            strSQL.AppendLine("FROM   WorkgroupMember wm WITH (NOLOCK) ");
            strSQL.AppendLine("       INNER JOIN Workgroup w WITH (NOLOCK) ON wm.WorkgroupId = w.WorkgroupId ");
            strSQL.AppendLine("WHERE  wm.ResourceId = @ResourceId ");
            strSQL.AppendLine("       AND wm.Historical = 0x0 ");
            // With a non-empty portfolio id, a UNION appends every workgroup that holds access to
            // that portfolio in PortfolioAccess. UNION removes rows repeated across both halves,
            // so a workgroup the resource belongs to that also has access appears once.
            if (!criteria.PortfolioId.Equals(Guid.Empty))
            {
                strSQL.AppendLine("UNION ");
                strSQL.AppendLine("SELECT DISTINCT w.Workgroupid, ");
                strSQL.AppendLine("       w.Name AS WorkgroupName ");
                strSQL.AppendLine("FROM   Workgroup w WITH (NOLOCK) ");
                strSQL.AppendLine("       INNER JOIN PortfolioAccess a WITH (NOLOCK) ON a.UserAccessId = w.WorkgroupId ");
                strSQL.AppendLine("WHERE  a.PortfolioId = @PortfolioId");
            }

            using (var command = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                db.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);
                // @PortfolioId is added only under the same test that appended its placeholder to
                // the SQL. This keeps the parameters in step with the query text.
                if (!criteria.PortfolioId.Equals(Guid.Empty))
                {
                    db.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, criteria.PortfolioId);
                }
                using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValuePair(reader.GetGuid("WorkgroupId"),
                                              reader.GetString("WorkgroupName")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Holds both ids for the two-argument GetList. The portal uses this type to choose the
        /// second DataPortal_Fetch overload.
        /// </summary>
        [Serializable]
        protected internal class ResPorCriteria : CPCriteriaBase<ResPorCriteria>
        {

            #region Business Properties and Methods

            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
            internal System.Guid PortfolioId
            {
                get { return ReadProperty(PortfolioIdProperty); }
                set { LoadProperty(PortfolioIdProperty, value); }
            }

            #endregion
            #region Constructor

            /// <summary>
            /// Internal parameterless constructor, so callers outside the assembly cannot create
            /// the criteria directly.
            /// </summary>
            internal ResPorCriteria() { /* require use of factory method */ }

            internal ResPorCriteria(Guid resourceId, Guid portfolioId)
            {
                ResourceId = resourceId;
                PortfolioId = portfolioId;
            }

            #endregion
        }

    }
}
