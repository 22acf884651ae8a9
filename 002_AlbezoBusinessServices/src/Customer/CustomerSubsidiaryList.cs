/*
 * Loads the read-only list of a customer's subsidiaries that the logged-in user is allowed to see.
 * GetSubsidiaryClients passes the parent customer id through the data portal to the criteria
 * Child_Fetch, which runs one parameterized query. Each row becomes a CustomerSubsidiaryInfo
 * through that class's Child_Fetch, whose column names match the aliases selected here. Rows come
 * back sorted by subsidiary name.
 */
namespace Albezo.BusinessServices.Customer
{
    using System;
    using System.Text;
    using System.Collections.Generic;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.BO.Rules;
    using Albezo.CommonServices.BO.Data;
    using Csla.Core;
    using Csla;
    using System.Data.Common;
    using System.Data;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Microsoft.Practices.EnterpriseLibrary.Data;

    /// <summary>
    /// The Subsidiaries of a Customer List
    /// </summary>
    [Serializable]
    public class CustomerSubsidiaryList : CPReadOnlyListBase<CustomerSubsidiaryList, CustomerSubsidiaryInfo>
    {
        #region Factory methods

        /// <summary>
        /// Create the full list for the specified query
        /// </summary>
        internal static CustomerSubsidiaryList GetSubsidiaryClients(Guid customerId)
        {
            // Wrapping the id in SingleCriteria makes the data portal call the criteria overload
            // of Child_Fetch below.
            return DataPortal.FetchChild<CustomerSubsidiaryList>(new SingleCriteria<CustomerSubsidiaryList, Guid>(customerId));
        }

        #region Fetch

        /// <summary>
        /// Gets the Subsidiary of a Customer child list.
        /// </summary>
        internal static CustomerSubsidiaryList GetCustomerSubsidiaryList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerSubsidiaryList>(reader);
        }

        /// <summary>
        /// Fetches the child list.
        /// </summary>
        protected void Child_Fetch(SingleCriteria<CustomerSubsidiaryList, Guid> criteria)
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder(1239);
            sb.Append(" SELECT\t\tc.CustomerId ");
            sb.Append("\t\t\t, c.Name ");
            sb.Append("\t\t\t, c.AlternateName ");
            sb.Append("\t\t\t, c.availableToAll ");
            sb.Append("\t\t\t, ( ");
            // availableTo counts CustomerAvailableTo rows linking this user to this subsidiary, so
            // 0 means no link and any positive number means at least one.
            sb.Append("\t\t\t\tSELECT\tCOUNT(1) ");
            sb.Append("\t\t\t\tFROM\tCustomerAvailableTo ca WITH (NOLOCK) ");
            sb.Append("\t\t\t\tWHERE\tca.ResourceId = @LoggedInUserId ");
            sb.Append("\t\t\t\t\t\tAND ca.Customerid = c.Customerid ");
            sb.Append("\t\t\t) 'availableTo' ");
            sb.Append("\t\t\t, c.Business1Address ");
            sb.Append("\t\t\t, c.Business1AddressLine2 ");
            sb.Append("\t\t\t, c.Business1AddressLine3 ");
            sb.Append("\t\t\t, c.Business1City ");
            sb.Append("\t\t\t, p.Name 'Business1Province' ");
            sb.Append("\t\t\t, c.Business1Country 'Business1CountryID' ");
            sb.Append("\t\t\t, ct.[Description] 'Business1Country' ");
            sb.Append("\t\t\t, c.Business1Postal\t");
            sb.Append("\t\t\t, c.MainPhone ");
            sb.Append("\t\t\t, ss.[Description]\t'SalesStatus' ");
            sb.Append("\t\t\t, cs.[Description]\t'AccountStatus' ");
            sb.Append(" FROM\t\tCustomer c WITH (NOLOCK) ");
            // Inner joins drop any subsidiary whose sales or customer status code has no matching
            // row; the descriptions, not the codes, are returned.
            sb.Append("\t\t\tINNER JOIN SalesStatus ss WITH (NOLOCK) ON ss.Code = c.SalesStatus ");
            sb.Append("\t\t\tINNER JOIN CustomerStatus cs WITH (NOLOCK) ON cs.Code = c.CustomerStatus ");
            // The access function runs per subsidiary and is filtered on Accessible = 1 below, so
            // subsidiaries the user cannot access never reach the list.
            sb.Append("\t\t\tCROSS APPLY dbo.FT_AccessCheckResourceToCustomer(@LoggedInUserId,C.CustomerId) f1 ");
            // Outer joins keep subsidiaries with no matching province or country; those name
            // columns then come back null.
            sb.Append("\t\t\tLEFT OUTER JOIN Province p WITH (NOLOCK) ON c.Business1Province = p.ProvinceId ");
            sb.Append("\t\t\tLEFT OUTER JOIN Country ct WITH (NOLOCK) ON ct.Code = c.Business1Country ");
            sb.Append(" WHERE\t\tc.ParentCustomerid = @CustomerId ");
            // Deleted subsidiaries, and those whose sales status row is flagged deleted, are
            // excluded.
            sb.Append("\t\t\tAND c.Deleted = 0x0 ");
            sb.Append("\t\t\tAND ss.Deleted = 0x0 ");
            sb.Append("\t\t\tAND f1.Accessible = 1 ");
            sb.Append(" ORDER BY c.Name ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // The current user's id is parsed from GlobalContext; a missing entry or a
                // non-Guid value throws before the query runs.
                db.AddInParameter(command, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(command, "@CustomerId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    // The list is read-only to callers, so it is opened only for the load, and
                    // list-changed events are held back until every row has been added.
                    IsReadOnly = false;
                    while (reader.Read())
                    {
                        this.Add(CustomerSubsidiaryInfo.GetItem(reader));
                    }
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }

        #endregion

        #endregion
    }
}
