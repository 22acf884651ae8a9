/*
 * Lists the active, non-deleted standard metrics as a read-only list mapping STDMetricId to metric
 * name. GetMetricTargetTypes fetches through the CSLA data portal on every call. DataPortal_Fetch
 * fills the list from one joined query, ordered by metric name and then by category sort order.
 */
using System;
using System.Linq;
using System.Text;
using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a MetricTargetType CPNameValueList
    /// </summary>
    [Serializable()]
    public class MetricTargetTypeNameValueList : CPNameValueListBase<System.Guid, string>
    {
        public static MetricTargetTypeNameValueList GetMetricTargetTypes()
        {
            return DataPortal.Fetch<MetricTargetTypeNameValueList>();
        }

        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder(1024);

            commandText.Append("SELECT s.STDMetricId, s.Name ");
            commandText.Append("FROM IPISTDMetric s WITH (NOLOCK) ");
            commandText.Append("INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON s.MetricUnitTypeId=u.MetricTargetUnitTypeId ");
            // The inner joins keep only metrics whose unit type and category type rows exist, and
            // the WHERE clause then also requires those rows to be non-deleted; Deleted and Active
            // are compared with the binary literals 0x0 and 0x1.
            commandText.Append("INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.MetricTypeId=s.MetricTypeId AND c.CategoryTypeId=s.CategoryTypeId ");
            commandText.Append("WHERE s.Deleted=0x0 ");
            commandText.Append("AND u.Deleted=0x0 ");
            commandText.Append("AND c.Deleted = 0x0 ");
            commandText.Append("AND s.Active = 0x1 ");
            //Removing S and T (SCOPE and TIME) from the list
            commandText.Append("AND c.Code IN ('PFC','PFR','PEF','PCT','PSA','PCH','PSB','PEB','PCP','0','D0','PPB','PBB') ");
            commandText.Append("ORDER BY s.Name, c.SortOrder");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {

                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        Add(new NameValuePair(dataReader.GetGuid("STDMetricId"), dataReader.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
    }
}
