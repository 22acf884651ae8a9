using System;
using System.Text;

using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using System.Data;
using System.Data.Common;
using System.Security.Principal;

namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// A read-only class providing access to customer contact information.
    /// </summary>
    [Serializable()]
    public class CustomerContact : CPReadOnlyBase<CustomerContact>
    {

        #region Fields

        /// <summary>
        /// Registers Contact property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ContactProperty = RegisterProperty<IdentityField<Guid>>(p => p.Contact);
        /// <summary>
        /// A readonly IdentityField of a unique identifier for the contact.
        /// </summary>
        public IdentityField<Guid> Contact
        {
            get { return GetProperty(ContactProperty); }
        }

        /// <summary>
        /// Registers Prefix property.
        /// </summary>
        public static readonly PropertyInfo<string> PrefixProperty = RegisterProperty<string>(p => p.Prefix);
        /// <summary>
        /// A readonly field that indicates the prefix of the contact.
        /// </summary>
        public string Prefix
        {
            get { return GetProperty(PrefixProperty); }
        }

        /// <summary>
        /// Registers Suffix property.
        /// </summary>
        public static readonly PropertyInfo<string> SuffixProperty = RegisterProperty<string>(p => p.Suffix);
        /// <summary>
        /// A readonly field that indicates the suffix of the contact.
        /// </summary>
        public string Suffix
        {
            get { return GetProperty(SuffixProperty); }
        }

        /// <summary>
        /// Registers Title property.
        /// </summary>
        public static readonly PropertyInfo<string> TitleProperty = RegisterProperty<string>(p => p.Title);
        /// <summary>
        /// A readonly field that indicates the title of the contact.
        /// </summary>
        public string Title
        {
            get { return GetProperty(TitleProperty); }
        }

        /// <summary>
        /// Registers Email1 property.
        /// </summary>
        public static readonly PropertyInfo<string> Email1Property = RegisterProperty<string>(p => p.Email1);
        /// <summary>
        /// A readonly field that indicates the contact's primary email address.
        /// </summary>
        public string Email1
        {
            get { return GetProperty(Email1Property); }
        }

        /// <summary>
        /// Registers BusinessPhone property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessPhoneProperty = RegisterProperty<string>(p => p.BusinessPhone);
        /// <summary>
        /// A readonly field that indicates the contact's business phone number.
        /// </summary>
        public string BusinessPhone
        {
            get { return GetProperty(BusinessPhoneProperty); }
        }

        /// <summary>
        /// Registers ContactType property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ContactTypeProperty = RegisterProperty<IdentityField<Guid>>(p => p.ContactType);
        /// <summary>
        /// A readonly IdentityField of a unique identifier for the contact type.
        /// </summary>
        public IdentityField<Guid> ContactType
        {
            get { return GetProperty(ContactTypeProperty); }
        }

        /// <summary>
        /// Registers Customer property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerProperty = RegisterProperty<IdentityField<Guid>>(p => p.Customer);
        /// <summary>
        /// A readonly IdentityField of a unique identifier for the customer of that the contact is associated to.
        /// </summary>
        public IdentityField<Guid> Customer
        {
            get { return GetProperty(CustomerProperty); }
        }

        /// <summary>
        /// Registers Reference property.
        /// </summary>
        public static readonly PropertyInfo<bool> ReferenceProperty = RegisterProperty<bool>(p => p.Reference);
        /// <summary>
        /// A readonly field that indicates whether the contact is a reference.
        /// </summary>
        public bool Reference
        {
            get { return GetProperty(ReferenceProperty); }
        }

        /// <summary>
        /// Registers AvailableToMe property.
        /// </summary>
        public static readonly PropertyInfo<int> AvailableToMeProperty = RegisterProperty<int>(p => p.AvailableToMe);
        /// <summary>
        /// A readonly field that indicates whether the contact is available to the current user.
        /// </summary>
        public int AvailableToMe
        {
            get { return GetProperty(AvailableToMeProperty); }
        }

        /// <summary>
        /// Registers LastAccess property.
        /// </summary>
        public static readonly PropertyInfo<DateTime> LastAccessProperty = RegisterProperty<DateTime>(p => p.LastAccess);
        /// <summary>
        /// A readonly field that indicates the last time the contact was accessed.
        /// </summary>
        public DateTime LastAccess
        {
            get
            {
                return GetProperty(LastAccessProperty);
            }
        }
        #endregion


        #region Factory Methods
        /// <summary>
        /// This reads one row from the reader passed in. The caller controls which row is current
        /// and advances the reader.
        /// </summary>
        internal static CustomerContact GetCustomerContacts(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerContact>(reader);
        }

        public CustomerContact()
        { }
        #endregion

        #region Child Data Access
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The row must supply ContactId and FullName. FullName is the display text of Contact.
            LoadProperty(ContactProperty, reader.GetIdentityField("ContactId", "FullName"));
            LoadProperty(PrefixProperty, reader.GetString("Prefix"));
            LoadProperty(SuffixProperty, reader.GetString("Suffix"));
            LoadProperty(TitleProperty, reader.GetString("Title"));
            LoadProperty(Email1Property, reader.GetString("Email1"));
            LoadProperty(BusinessPhoneProperty, reader.GetString("BusinessPhone"));
            // This reads columns ContactType and contactTypeDesc. The query in CustomerContactList
            // returns the description as ContactTypeDesc, so the name lookup in the reader must
            // match regardless of case for this to load.
            LoadProperty(ContactTypeProperty, reader.GetIdentityField("ContactType", "contactTypeDesc"));
            // CusFullName is the customer's name. It is kept separate from the contact's FullName.
            LoadProperty(CustomerProperty, reader.GetIdentityField("CustomerId", "CusFullName"));
            LoadProperty(ReferenceProperty, reader.GetBoolean("Reference"));
            // The list query always returns 1 here, because only rows the user can access are
            // selected.
            LoadProperty(AvailableToMeProperty, reader.GetInt32("availableToMe"));
            // LastAccess comes from an outer join, so it is NULL when there is no GuestAccess row.
            // What CPSafeDataReader returns for NULL decides the value stored here.
            LoadProperty(LastAccessProperty, reader.GetDateTime("LastAccess"));
        }
        #endregion
    }
}
