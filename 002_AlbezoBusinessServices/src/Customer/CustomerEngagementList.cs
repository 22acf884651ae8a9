using System;

using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using System.Security.Principal;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// A read-only collection of CustomerEngagementInfo objects.
    /// </summary>
    [Serializable()]
    public class CustomerEngagementList : CPReadOnlyListBase<CustomerEngagementList, CustomerEngagementInfo>
    {
        
        /// <summary>
        /// Returns a list of CustomerEngagementInfo objects related to the supplied customerId.
        /// </summary>
        /// <param name="customerId">The results will be restricted to those engagements which belong to the supplied customerId.</param>
        /// <param name="status">A string representing engagement status code, optional when provided the results will only include engagements which belong to the customer and have the specified status.</param>
        /// <returns>A list of CustomerEngagement objects.</returns>
        public static CustomerEngagementList GetRelatedEngagements(Guid customerId,string status = "")
        {
            // status defaults to an empty string, which is passed through to the procedure
            // unchanged. The procedure decides what an empty status matches.
            return DataPortal.FetchChild<CustomerEngagementList>(new EngagementStatus(customerId, status));
        }

        internal static CustomerEngagementList GetCustomerEngagementList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerEngagementList>(reader);
        }

        protected void Child_Fetch(EngagementStatus criteria)
        {

            SqlDatabase _dbCPEngagementInfo = CPUtilities.CreateDatabase();

            using (DbCommand _dbCommand = CPUtilities.GetStoredProcCommand(_dbCPEngagementInfo, "GetEngagementsInfoCP"))
            {

                // The signed-in user's id comes from GlobalContext "LoggedInUser". It fails the
                // same way as in CustomerContactList when that entry is missing or not a Guid.
                _dbCPEngagementInfo.AddInParameter(_dbCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                _dbCPEngagementInfo.AddInParameter(_dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                _dbCPEngagementInfo.AddInParameter(_dbCommand, "@Status", DbType.String, criteria.Status);
                using (CPSafeDataReader _reader = new CPSafeDataReader(_dbCPEngagementInfo.ExecuteReader(_dbCommand)))
                {
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;

                    while (_reader.Read())
                    {
                        // Rows are added through Add rather than Items, which is why IsReadOnly
                        // has to be lifted around the loop.
                        this.Add(CustomerEngagementInfo.GetItem(_reader));
                    }

                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Internal class to serve as a container for criteria.
        /// </summary>
        [Serializable()]
        protected internal class EngagementStatus : CPCriteriaBase<EngagementStatus>
        {
            /// <summary>
            /// The criteria holds CustomerId and Status for the engagement query. It is
            /// serializable so that it can cross the data portal.
            /// </summary>
            internal Guid CustomerId { get; set; }
            internal string Status { get; set; }

            internal EngagementStatus(Guid customerId, string status)
            {
                CustomerId = customerId;
                Status = status;
            }
        }
    }
}
