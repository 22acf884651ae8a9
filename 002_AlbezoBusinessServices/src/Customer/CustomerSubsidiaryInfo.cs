namespace Albezo.BusinessServices.Customer
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Text;
    using Csla;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;

    /// <summary>
    /// A single Subsidiary of a Customer.
    /// </summary>
    [Serializable]
    public class CustomerSubsidiaryInfo : CPReadOnlyBase<CustomerSubsidiaryInfo>
    {
        #region Properties

        /// <summary>
        /// Identifies the SubsidiaryCustomer property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> SubsidiaryCustomerProperty = RegisterProperty<IdentityField<Guid>>(p => p.SubsidiaryCustomer);

        /// <summary>
        /// The name of the SubsidiaryCustomer of Customer.
        /// </summary>
        public IdentityField<Guid> SubsidiaryCustomer
        {
            // Holds the subsidiary's id and name, with the alternate name also read from the row.
            get { return GetProperty<IdentityField<Guid>>(SubsidiaryCustomerProperty); }
        }

        /// <summary>
        /// Identifies the AvailableToAll property.
        /// </summary>
        public static readonly PropertyInfo<bool> AvailableToAllProperty = RegisterProperty<bool>(p => p.AvailableToAll);

        /// <summary>
        /// Gets the status of the AvailableToAll property.
        /// </summary>
        /// <value>The AvailableToAll.</value>
        public bool AvailableToAll
        {
            get { return this.GetProperty<bool>(AvailableToAllProperty); }
        }

        /// <summary>
        /// Identifies the AvailableTo property.
        /// </summary>
        public static readonly PropertyInfo<int> AvailableToProperty = RegisterProperty<int>(p => p.AvailableTo);

        /// <summary>
        /// Gets the status of the AvailableTo property.
        /// </summary>
        /// <value>AvailableTo.</value>
        public int AvailableTo
        {
            // The number of direct access rows for the signed-in user; anything above 0 means that
            // user has been granted access to this subsidiary.
            get { return this.GetProperty<int>(AvailableToProperty); }
        }

        /// <summary>
        /// Identifies the Business Address 1 Line 1 Property property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessAddress1Line1Property = RegisterProperty<string>(c => c.BusinessAddress1Line1);

        /// <summary>
        /// The business address 1 line 1.
        /// </summary>
        /// <value>The business address 1 line 1.</value>
        public string BusinessAddress1Line1
        {
            get { return GetProperty<string>(BusinessAddress1Line1Property); }
        }

        #region Business1AddressLine2

        /// <summary>
        /// Identifies the Business Address 1 Line 2 Property property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessAddress1Line2Property = RegisterProperty<string>(c => c.BusinessAddress1Line2);

        /// <summary>
        /// The business address 1 line 2.
        /// </summary>
        /// <value>The business address 1 line 2.</value>
        public string BusinessAddress1Line2
        {
            get { return GetProperty<string>(BusinessAddress1Line2Property); }
        }

        #endregion

        #region Business1AddressLine3

        /// <summary>
        /// Identifies the Business Address 1 Line 3 Property property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessAddress1Line3Property = RegisterProperty<string>(c => c.BusinessAddress1Line3);

        /// <summary>
        /// The business address 1 line 3.
        /// </summary>
        /// <value>The business address 1 line 3.</value>
        public string BusinessAddress1Line3
        {
            get { return GetProperty<string>(BusinessAddress1Line3Property); }
        }

        #endregion

        #region Business Address 1 City

        /// <summary>
        /// Identifies the Business Address 1 City Property property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessAddress1CityProperty = RegisterProperty<string>(c => c.BusinessAddress1City);

        /// <summary>
        /// The business address 1 city.
        /// </summary>
        /// <value>The business address 1 city.</value>
        public string BusinessAddress1City
        {
            get { return GetProperty<string>(BusinessAddress1CityProperty); }
        }

        #endregion

        #region Business1Province

        /// <summary>
        /// Identifies the Business Address 1 Province Property property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessAddress1ProvinceProperty = RegisterProperty<string>(c => c.BusinessAddress1Province);

        /// <summary>
        /// The business address 1 province.
        /// </summary>
        /// <value>The business address 1 province.</value>
        public string BusinessAddress1Province
        {
            get { return GetProperty<string>(BusinessAddress1ProvinceProperty); }
        }

        #endregion

        #region Business1Country

        /// <summary>
        /// Identifies the Business Address 1 Country Property property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> BusinessAddress1CountryProperty = RegisterProperty<IdentityField<string>>(c => c.BusinessAddress1Country);

        /// <summary>
        /// The country in which business address 1 resides
        /// </summary>
        /// <value>The business address 1 country.</value>
        public IdentityField<string> BusinessAddress1Country
        {
            // The country code is the identity and the country description is the display text;
            // both may be null when the country join finds no match.
            get { return GetProperty<IdentityField<string>>(BusinessAddress1CountryProperty); }
        }

        #endregion

        #region Business1Postal

        /// <summary>
        /// Identifies the Business Address 1 Postal Property property.
        /// </summary>
        public static readonly PropertyInfo<string> BusinessAddress1PostalProperty = RegisterProperty<string>(c => c.BusinessAddress1Postal);

        /// <summary>
        /// The postal code of Business Address 1
        /// </summary>
        /// <value>The business address 1 postal code.</value>
        public string BusinessAddress1Postal
        {
            get { return GetProperty<string>(BusinessAddress1PostalProperty); }
        }

        #endregion

        /// <summary>
        /// Identifies the MainPhone property.
        /// </summary>
        public static readonly PropertyInfo<string> MainPhoneProperty = RegisterProperty<string>(c => c.MainPhone);

        /// <summary>
        /// The main phone number of the subsidiary.
        /// </summary>
        /// <value>The main phone number.</value>
        public string MainPhone
        {
            get { return GetProperty<string>(MainPhoneProperty); }
        }
        
        /// <summary>
        /// Identifies the sales status property.
        /// </summary>
        public static readonly PropertyInfo<string> SalesStatusProperty = RegisterProperty<string>(c => c.SalesStatus);

        /// <summary>
        /// The name of the subsidiary's sales status.
        /// </summary>
        public string SalesStatus
        {
            get { return GetProperty<string>(SalesStatusProperty); }
        }
        
        /// <summary>
        /// Identifies the account status property.
        /// </summary>
        public static readonly PropertyInfo<string> AccountStatusProperty = RegisterProperty<string>(c => c.AccountStatus);

        /// <summary>
        /// The name of the subsidiary's account status.
        /// </summary>
        public string AccountStatus
        {
            get { return GetProperty<string>(AccountStatusProperty); }
        }
        #endregion

        #region Data Access

        #region Fetch

        /// <summary>
        /// Gets the CustomerSubsidiaryInfo child object.
        /// </summary>
        internal static CustomerSubsidiaryInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerSubsidiaryInfo>(reader);
        }

        /// <summary>
        /// Fetch.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Column names here must match the aliases in the CustomerSubsidiaryList query, such
            // as availableTo and Business1CountryID.
            LoadProperty<IdentityField<Guid>>(SubsidiaryCustomerProperty, reader.GetIdentityField("CustomerId", "Name", "AlternateName"));
            LoadProperty<bool>(AvailableToAllProperty, reader.GetBoolean("availableToAll"));
            // Read as Int32 because SQL COUNT returns int.
            LoadProperty<int>(AvailableToProperty, reader.GetInt32("availableTo"));
            LoadProperty<string>(BusinessAddress1Line1Property, reader.GetString("Business1Address"));
            LoadProperty<string>(BusinessAddress1Line2Property, reader.GetString("Business1AddressLine2"));
            LoadProperty<string>(BusinessAddress1Line3Property, reader.GetString("Business1AddressLine3"));
            LoadProperty<string>(BusinessAddress1CityProperty, reader.GetString("Business1City"));
            // This column is the province name from the Province join, not the province id stored
            // on the customer.
            LoadProperty<string>(BusinessAddress1ProvinceProperty, reader.GetString("Business1Province"));
            LoadProperty<IdentityField<string>>(BusinessAddress1CountryProperty, reader.GetCodeField("Business1CountryID", "Business1Country"));
            LoadProperty<string>(BusinessAddress1PostalProperty, reader.GetString("Business1Postal"));
            LoadProperty<string>(MainPhoneProperty, reader.GetString("MainPhone"));
            // Sales and account statuses are loaded as descriptions only, for display; their codes
            // are not kept.
            LoadProperty<string>(SalesStatusProperty, reader.GetString("SalesStatus"));
            LoadProperty<string>(AccountStatusProperty, reader.GetString("AccountStatus"));
        }
        #endregion

        #endregion
    }
}
