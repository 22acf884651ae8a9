/*
 * Returns the contacts of one customer that the logged-in user is allowed to see, as a read-only
 * list of CustomerContact items. GetContacts wraps the customer id in criteria, and Child_Fetch
 * then runs a SQL text query that joins contacts to an access check for the current user. Each row
 * of the result becomes one CustomerContact. The user id comes from
 * ApplicationContext.GlobalContext["LoggedInUser"].
 */
using System;
using System.Linq;
using System.Text;

using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using System.Security.Principal;

namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// A read-only collection of CustomerContact objects.
    /// </summary>
    [Serializable()]
    public class CustomerContactList : CPReadOnlyListBase<CustomerContactList, CustomerContact>
    {
        /// <summary>
        /// Requests the list of contacts for the customer.
        /// </summary>
        /// <param name="customerId">The unique identifier of the customer in which to retrieve contacts.</param>
        public static CustomerContactList GetContacts(Guid customerId)
        {
            return DataPortal.FetchChild<CustomerContactList>(new SingleCriteria<CustomerContactList, Guid>(customerId));
        }

        internal static CustomerContactList GetCustomerContactList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerContactList>(reader);
        }

        protected void Child_Fetch(SingleCriteria<CustomerContactList, Guid> criteria)
        {

            SqlDatabase _dbCPContact = CPUtilities.CreateDatabase();

            StringBuilder _sql = new StringBuilder();

            // This is the constant 1 because every returned row has already passed the inner join
            // on AccessCheck_Contact with Accessible = 1.
            _sql.Append("SELECT 1 availableToMe, ");
            _sql.Append("       c.ContactId, ");
            _sql.Append("       c.Prefix, ");
            // A null Name becomes an empty string, so FullName is never null, and unnamed contacts
            // sort ahead of the named ones.
            _sql.Append("       isnull(c.Name,'') FullName, ");
            _sql.Append("       c.Title, ");
            _sql.Append("       c.Suffix, ");
            _sql.Append("       c.Email1, ");
            _sql.Append("       c.BusinessPhone, ");
            _sql.Append("       c.ContactType, ");
            // The column aliases are the names that CustomerContact.Child_Fetch reads, so renaming
            // one here would break loading.
            _sql.Append("       ct.DESCRIPTION ContactTypeDesc, ");
            _sql.Append("       c.Reference, ");
            _sql.Append("       ga.LastAccess, ");
            _sql.Append("       c.CustomerId, ");
            _sql.Append("       cus.FullName CusFullName ");
            _sql.Append("FROM   Contact c WITH (NOLOCK) ");
            _sql.Append("       INNER JOIN Customer cus WITH (NOLOCK) ");
            _sql.Append("         ON c.CustomerId = cus.CustomerId ");
            // This inner join drops every contact that has no accessible row for the logged-in
            // user.
            _sql.Append("       INNER JOIN dbo.AccessCheck_Contact ac ");
            _sql.Append("         ON c.ContactId = ac.ContactId AND ac.ResourceId = @LoggedInUserId ");
            _sql.Append("         AND ac.Accessible = 0x1 ");
            // The outer joins keep contacts that have no contact type or guest access row, and
            // those columns come back null.
            _sql.Append("       LEFT OUTER JOIN ContactType ct WITH (NOLOCK) ");
            _sql.Append("         ON ct.Code = c.ContactType ");
            _sql.Append("        LEFT OUTER JOIN GuestAccess ga WITH (NOLOCK) ");
            _sql.Append("         ON c.ContactId = ga.ContactId ");
            _sql.Append("WHERE  c.CustomerId = @CustomerId ");
            // Contacts flagged as deleted are left out.
            _sql.Append("       AND c.Deleted = 0x0 ");
            _sql.Append("ORDER BY isnull(c.Name,''), ");
            _sql.Append("         c.Suffix");

            using (DbCommand _dbCommand = CPUtilities.GetSqlStringCommand(_dbCPContact, _sql.ToString()))
            {

                // GlobalContext must hold "LoggedInUser" as a Guid string. A missing entry throws
                // on ToString, and text that is not a Guid makes the Guid constructor throw.
                _dbCPContact.AddInParameter(_dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                _dbCPContact.AddInParameter(_dbCommand, "@CustomerId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader _reader = new CPSafeDataReader(_dbCPContact.ExecuteReader(_dbCommand)))
                {
                    // The list is read-only once loaded, so IsReadOnly is lifted just while items
                    // are added and then set back, with change events held back for the same span.
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;

                    while (_reader.Read())
                    {
                        Items.Add(CustomerContact.GetCustomerContacts(_reader));
                    }

                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }
    }
}
