using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Text;
using Csla;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// List of standard metric names for use in create new standard metric menu
	/// </summary>
	[Serializable]
	public class StandardMetricNameValueList : CPNameValueListBase<System.Guid, string>
    {
        #region Factory Methods

        /// <summary>
		/// Fetches a list of all standard metrics for portfolio base metrics
		/// </summary>
		public static StandardMetricNameValueList GetStandardMetrics()
		{
			return DataPortal.Fetch<StandardMetricNameValueList>();
		}

        /// <summary>
        /// Fetches a list of standard metrics for specific portfolio calculations 
        /// and not already selected for this portfolio.
        /// </summary>
        /// <param name="portfolioId">Id of portfolio we are getting standard metrics for</param>
        public static StandardMetricNameValueList GetStandardMetrics(Guid portfolioId)
        {
            return DataPortal.Fetch<StandardMetricNameValueList>(new SingleCriteria<StandardMetricNameValueList, Guid>(portfolioId));
        }

		#endregion

		#region "DataPortal sections"
		/// <summary>
		/// Called by the DataPortal to fetch a list of standard metrics.
		/// </summary>
		protected void DataPortal_Fetch()
		{
		    this.RaiseListChangedEvents = false;
		    this.IsReadOnly = false;

            // This overload loads every active, non-deleted standard metric whose unit type and
            // category type are also non-deleted. The category code set here must stay the same as
            // in the portfolio overload, or the two lists will differ.
            SqlDatabase db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder(1024);
            sb.Append("SELECT s.STDMetricId, s.Name ");
            sb.Append("FROM IPISTDMetric s WITH (NOLOCK) ");
            sb.Append("INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON s.MetricUnitTypeId=u.MetricTargetUnitTypeId ");
            sb.Append("INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.MetricTypeId=s.MetricTypeId AND c.CategoryTypeId=s.CategoryTypeId ");
            sb.Append("WHERE s.Deleted=0x0 ");
            sb.Append("AND u.Deleted=0x0 ");
            // This overload checks c.Deleted, but the portfolio overload does not, so the two
            // queries are not fully symmetric.
            sb.Append("AND c.Deleted = 0x0 ");
            sb.Append("AND s.Active = 0x1 ");
            sb.Append("AND c.Code IN ('PFC','PFR','PEF','PCT','PSA','PCH','PSB','PEB','PCP','0','D0','PPB','PBB') ");
            // One metric can join several category rows, so it can appear once per matching
            // category. The c.SortOrder term only orders those repeats under the same name.
            sb.Append("ORDER BY s.Name, c.SortOrder");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("STDMetricId"), reader.GetString("Name")));
                    }
                }
            }

            // In theory, we need IsReadOnly = true in the finally block above; however, an error in
            // record processing on the client is almost certainly going to be a program logic error
            // and unrelated to database access.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
		}

        /// <summary>
        /// Called by the DataPortal to fetch a list of standard metrics based on portfolio id (who aren't already selected).
        /// </summary>
        /// <param name="criteria">Criteria</param>
        protected void DataPortal_Fetch(SingleCriteria<StandardMetricNameValueList, Guid> criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder(1024);
            sb.Append("SELECT s.STDMetricId, s.Name ");
            sb.Append("FROM IPISTDMetric s WITH (NOLOCK) ");
            sb.Append("INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON s.MetricUnitTypeId=u.MetricTargetUnitTypeId ");
            sb.Append("INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.MetricTypeId=s.MetricTypeId AND c.CategoryTypeId=s.CategoryTypeId ");
            sb.Append("WHERE s.Deleted=0x0 ");
            sb.Append("AND u.Deleted=0x0 ");
            sb.Append("AND s.Active=0x1 ");
            sb.Append("AND c.Code IN ('PFC','PFR','PEF','PCT','PSA','PCH','PSB','PEB','PCP','0','D0','PPB','PBB') ");
            // Metrics already linked to the portfolio through a non-deleted IPIMetric are left
            // out. An unknown or empty portfolio id therefore returns the same rows as the
            // parameterless overload.
            sb.Append("AND s.STDMetricId NOT IN ");
                sb.Append("(SELECT a.STDMetricId ");
                sb.Append("FROM IPISTDMetric a WITH (NOLOCK) ");
                    // The alias c is reused for IPIMetric inside the subquery. Inside the
                    // parentheses c.Deleted refers to IPIMetric; outside them the outer ORDER BY
                    // c.SortOrder still refers to IPICategoryType.
                    sb.Append("INNER JOIN IPIMetric c WITH (NOLOCK) ON a.STDMetricId=c.STDMetricId ");
                    sb.Append("INNER JOIN PortfolioMetrics b WITH (NOLOCK) ON b.MetricId=c.MetricId ");
                sb.Append("WHERE b.PortfolioId=@PortfolioId ");
                sb.Append("AND c.Deleted=0x0) ");
            sb.Append("ORDER BY s.Name, c.SortOrder");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(command, "@PortfolioId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("STDMetricId"), reader.GetString("Name")));
                    }
                }
            }

            // In theory, we need IsReadOnly = true in the finally block above; however, an error in
            // record processing on the client is almost certainly going to be a program logic error
            // and unrelated to database access.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
		#endregion
	}
}
