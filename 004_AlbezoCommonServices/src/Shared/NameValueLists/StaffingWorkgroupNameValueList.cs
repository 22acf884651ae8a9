using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// CSLA-based read-only list populated with the workgroups of a customer's sales rep, using key=WorkgroupId.
    /// </summary>
    [Serializable]
    public class StaffingWorkgroupNameValueList : CPNameValueListBase<Guid, StaffingWorkgroupNameValueList.StaffingWorkgroupResult>
    {
        /// <summary>
        /// The Staffing Workgroup result class is to specify all the properties that needed on the drop down list of Staffing Workgroups. 
        /// </summary>
        [Serializable]
        public class StaffingWorkgroupResult 
        {
            /// <summary>
            /// Gets or sets the WorkgroupId
            /// </summary>
            public Guid WorkgroupId { get; set; }
            /// <summary>
            /// Gets or sets the Name
            /// </summary>
            public string Name { get; set; }
            /// <summary>
            /// Gets or sets the AlternateName
            /// </summary>
            public string AlternateName { get; set; }
            /// <summary>
            /// Gets or sets the default billing office id
            /// </summary>
            public Guid DefaultBillingOfficeId { get; set; }

            /// <summary>
            /// Staffing Workgroup Result 
            /// </summary>
            /// <param name="workgroupId">workgroup id</param>
            /// <param name="name">workgroup name</param>
            /// <param name="alternateName">workgroup alternate name</param>
            /// <param name="defaultBillingOfficeId">workgroup default billing office id</param>
            public StaffingWorkgroupResult(Guid workgroupId, string name, string alternateName, Guid defaultBillingOfficeId)
            {
                this.WorkgroupId = workgroupId;
                this.Name = name;
                this.AlternateName = alternateName;
                this.DefaultBillingOfficeId = defaultBillingOfficeId;
            }
        }


        /// <summary>
        /// Fetches a list of staffing workgroups.
        /// </summary>
        /// <param name="customerId">The id of the staffing customer to fetch staffing workgroups for.</param>
        public static StaffingWorkgroupNameValueList GetStaffingWorkgroups(Guid customerId)
        {
            return DataPortal.Fetch<StaffingWorkgroupNameValueList>(new SingleCriteria<StaffingWorkgroupNameValueList, Guid>(customerId));
        }

        #region DataPortal Methods

        /// <summary>
        /// DataPortal Fetch worker method.
        /// </summary>
        /// <param name="criteria">Criteria - id of the staffing customer to fetch staffing workgroups for.</param>
        protected void DataPortal_Fetch(SingleCriteria<StaffingWorkgroupNameValueList, Guid> criteria)
        {
            // Raising list-change events is paused and the read-only lock is lifted so rows can be
            // added during the load; both are restored at the end. If a query or read throws,
            // neither is restored.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sb = new StringBuilder();
            sb.Append("SELECT W.Name, W.AlternateName, W.WorkgroupId, W.DefaultBillingOfficeId ");
            sb.Append("FROM Customer C WITH (NOLOCK) ");
            // Only current memberships of the customer's sales rep count: rows with Historical =
            // 0. A customer with no sales rep, or a rep with no current workgroups, gives an empty
            // list rather than an error.
            sb.Append("INNER JOIN WorkgroupMember WM WITH (NOLOCK) ON C.SalesRepId = WM.ResourceID AND WM.Historical = 0 ");
            sb.Append("INNER JOIN Workgroup W WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupID ");
            sb.Append("WHERE C.CustomerID = @CustomerID ");
            sb.Append("ORDER BY W.Name ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // The parameter is named @CustomerId while the SQL uses @CustomerID. SQL Server
                // parameter names follow the server collation, so this pairing depends on that
                // collation ignoring case.
                db.AddInParameter(command, "@CustomerId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // The key and the result object both carry WorkgroupId. If the rep holds more
                    // than one current membership in the same workgroup, that workgroup appears
                    // more than once.
                    while (reader.Read())
                        this.Add(new NameValuePair(reader.GetGuid("WorkgroupId"), new StaffingWorkgroupResult(reader.GetGuid("WorkgroupId"), reader.GetString("Name"), reader.GetString("AlternateName"), reader.GetGuid("DefaultBillingOfficeId"))));
                }
            }

            // The list is locked again only after every row is in, so callers always receive a
            // complete read-only list.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
