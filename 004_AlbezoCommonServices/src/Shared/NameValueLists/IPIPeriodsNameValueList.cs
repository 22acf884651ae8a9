/*
 * Loads a read-only list of IPI periods from the database, each keyed by its period Guid and shown
 * by a name built from its year and period. GetList goes through the CSLA data portal, which runs
 * the parameterless DataPortal_Fetch; that method unlocks the list, adds one pair per row, then
 * locks it again.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a System.Collections.Generic.IList&lt;T&gt; of IPIPeriod
    /// objects.
    /// </summary>
    [Serializable()]
    public class IPIPeriodsNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Factory Methods

        /// <summary>
        /// Returns all ipiperiod. 
        /// </summary>
        public static IPIPeriodsNameValueList GetList()
        {
            return DataPortal.Fetch<IPIPeriodsNameValueList>();
        }

        #endregion

        #region Constructor

        /// <summary>
        /// For framework use only.
        /// </summary>
        public IPIPeriodsNameValueList()
        { }

        #endregion

        #region Data Access

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // turn off list-changed events
            this.RaiseListChangedEvents = false;
            // temporarily allow changes
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();

            // The display text joins the year name and the period with one space, so year name
            // "2020" and period "Q1" give "2020 Q1".
            sb.Append("select ip.IPIPeriodId, (iy.Name + ' ' + ip.Period) as sName, ip.StartDate , (ip.EndDate + 1) as EndDate ");
            sb.Append(" from IPIPeriod ip  WITH (NOLOCK) ");
            sb.Append(" INNER JOIN IPIYear iy  WITH (NOLOCK) on (ip.IPIYearId = iy.IPIYearId) ");
            // A row is kept only when both the period and its year have a zero deleted flag.
            sb.Append(" where iy.deleted = 0x0 and ip.deleted = 0x0 ");
            // Sorting by year start, then period start, keeps each year's periods together in date
            // order, and rows are added in the reader's order.
            sb.Append(" order by iy.StartDate, ip.StartDate ");


            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("IPIPeriodId"), dr.GetString("sName")));
                    }
                }
            }

            // allow change notification
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
