/*
 * Loads the opportunities related to a customer by running the GetOpportunityForCustInfo procedure
 * for the logged-in user and that customer. Each result row becomes one CustomerOpportunityInfo.
 */
using System;
using System.Data;
using System.Text;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.BusinessServices.Customer
{
    #region CustomerOpportunityList
    [Serializable()]
    public class CustomerOpportunityList : CPReadOnlyListBase<CustomerOpportunityList, CustomerOpportunityInfo>
    {

        #region Factory Methods

        public static CustomerOpportunityList GetRelatedOpportunities(Guid customerId)
        {
            // FetchChild runs Child_Fetch in the calling process rather than through a remote data
            // portal.
            return DataPortal.FetchChild<CustomerOpportunityList>(new SingleCriteria<CustomerOpportunityList, Guid>(customerId));
        }

        internal static CustomerOpportunityList GetCustomerOpportunityList(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<CustomerOpportunityList>(reader);
		}

		protected void Child_Fetch(SingleCriteria<CustomerOpportunityList, Guid> criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder sb = new StringBuilder();

			sb.Append("EXEC GetOpportunityForCustInfo ");
			sb.Append("  @LoggedInUserId , ");
			sb.Append("  @CustomerId ");

			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				// The user id is read from the global context entry LoggedInUser and parsed as a
				// Guid, so a missing entry or a value not in Guid format makes the fetch throw
				// before any query runs.
				db.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.Value);

				using (Albezo.CommonServices.BO.Data.CPSafeDataReader reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					this.RaiseListChangedEvents = false;
					// The list is read-only to callers, so IsReadOnly is lifted only while rows
					// are added and restored afterwards.
					this.IsReadOnly = false;
					while (reader.Read())
					{
						this.Add(CustomerOpportunityInfo.GetItem(reader));
					}
					this.IsReadOnly = true;
					this.RaiseListChangedEvents = true;
				}
			}
		}

        #endregion
    }
    #endregion
}
