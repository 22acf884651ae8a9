using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// ContactInfo (read only object).<br/>
    /// This is a generated <see cref="ContactInfo"/> business object.
    /// </summary>
    [Serializable]
    public class ContactInfo : CPReadOnlyBase<ContactInfo>
    {
        #region Properties and Methods
        /// <summary>
        /// Maintains metadata about <see cref="ContactId"/> property.
        /// </summary>
        public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(p => p.ContactId);
        /// <summary>
        /// Gets the Contact Id value.
        /// </summary>
        public Guid ContactId
        {
            get { return GetProperty(ContactIdProperty); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Name"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        /// <summary>
        /// Gets the Name value.
        /// </summary>
        public string Name
        {
            get { return GetProperty(NameProperty); }
        }
        
        /// <summary>
        /// Maintains metadata about <see cref="Email1"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> Email1Property = RegisterProperty<string>(p => p.Email1);
        /// <summary>
        /// Gets the Email1 value.
        /// </summary>
        public string Email1
        {
            get { return GetProperty(Email1Property); }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Factory method. Loads a <see cref="ContactInfo"/> object from the database.
        /// </summary>
        /// <param name="contactId">The Contact Id.</param>
        /// <returns>A reference to the fetched <see cref="ContactInfo"/> object.</returns>
        public static ContactInfo GetContact(Guid contactId)
        {
            // DataPortal chooses the DataPortal_Fetch overload from the criteria type; a Guid
            // criteria reaches the identifier lookup.
            return DataPortal.Fetch<ContactInfo>(new SingleCriteria<ContactInfo, Guid>(contactId));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="ContactInfo"/> object from the database.
        /// </summary>
        /// <param name="email">The email address.</param>
        /// <returns>A reference to the fetched <see cref="ContactInfo"/> object.</returns>
        public static ContactInfo GetContactByEmailAddress(string email)
        {
            // A string criteria routes to the email overload, so both factories must keep distinct
            // criteria value types.
            return DataPortal.Fetch<ContactInfo>(new SingleCriteria<ContactInfo, string>(email));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Loads a <see cref="ContactInfo"/> object from the database, based on given criteria.
        /// </summary>
        /// <param name="criteria">The Fetch criteria.</param>
        protected void DataPortal_Fetch(SingleCriteria<ContactInfo, Guid> criteria)
        {
            var cmTmp = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cmTmp,
                    @"SELECT c.ContactId, 
                                        c.Name, c.Email1
                                FROM   Contact c WITH (NOLOCK)
                                WHERE  c.ContactId = @ContactId"))
            {
                cmTmp.AddInParameter(cmd, "@ContactId", DbType.Guid, criteria.Value);

                // The data reader wrapper is disposed with the command, so every column has to be
                // loaded inside this block.
                using (var dr = new CPSafeDataReader(cmTmp.ExecuteReader(cmd)))
                {
                    // Only the first row is read. ContactId is used as the key, so at most one row
                    // is expected; no row means the identifier does not exist and
                    // RecordNotFoundException is raised instead of returning an empty object.
                    if (dr.Read())
                    {
                        LoadProperty(ContactIdProperty, dr.GetGuid("ContactId"));
                        LoadProperty(NameProperty, dr.GetString("Name"));
                        LoadProperty(Email1Property, dr.GetString("Email1"));

                    }
                    else
                        throw new RecordNotFoundException();
                }
            }
        }

        /// <summary>
        /// Loads a <see cref="ContactInfo"/> object from the database, based on given criteria.
        /// </summary>
        /// <param name="criteria">The Fetch criteria.</param>
        protected void DataPortal_Fetch(SingleCriteria<ContactInfo, string> criteria)
        {
            var cmTmp = CPUtilities.CreateDatabase();

            // Lookup by Email1 matches on exact equality, so whether case or spacing matter
            // depends on the column collation; if several contacts share the address, only the
            // first row the server returns is loaded.
            string str = @"SELECT c.ContactId,
                                        c.Name, Email1
                                FROM   Contact c WITH (NOLOCK)
                                WHERE  c.Email1 = @Email";

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cmTmp,
                   str.ToString()))
            {
                // The email is passed as a parameter rather than concatenated into the SQL text,
                // so quotes in an address cannot alter the query.
                cmTmp.AddInParameter(cmd, "@Email", DbType.String, criteria.Value);
                using (var dr = new CPSafeDataReader(cmTmp.ExecuteReader(cmd)))
                {
                    // A missing email raises RecordNotFoundException rather than returning null,
                    // so callers probing for an unknown address must catch it.
                    if (dr.Read())
                    {
                        LoadProperty(ContactIdProperty, dr.GetGuid("ContactId"));
                        LoadProperty(NameProperty, dr.GetString("Name"));
                        LoadProperty(Email1Property, dr.GetString("Email1"));

                    }
                    else
                        throw new RecordNotFoundException();
                }
            }
        }
        #endregion
    }
}
