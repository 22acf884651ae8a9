/*
 * Holds one customer record as an editable CSLA business object, with managed properties mapped to
 * customer columns, four child lists loaded with the record, and related collections loaded on
 * first access. The factory methods call the CSLA data portal, which routes each criteria type to
 * the matching DataPortal_Create, DataPortal_Fetch, DataPortal_Insert, DataPortal_Update or
 * DataPortal_Delete method. Create and fetch both end by snapshotting the current sales status
 * into OriginalValues and running a full rule check. Insert and update write the row inside a SQL
 * transaction, compare the sales status with that snapshot to add a status-history item, append a
 * trace history entry, and save the children in the same transaction. Validation rules take their
 * label and message texts from page-content entries fetched by key in AddBusinessRules.
 */
using System;
using Albezo.BusinessServices.Resource;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.BusinessServices.Shared;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla.Serialization;
using Albezo.CommonServices;
using System.Data.Common;
using System.Data.SqlClient;
using Albezo.BusinessServices.TeamFolder;
using System.Data;
using System.Text;
namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// This class is used to access the Customer
    /// </summary>
    [Serializable]
    public class CustomerEntity : CPBusinessBase<CustomerEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {
        #region Public Properties

        #region Property Implementations

        /// <summary>
        /// CustomerId
        /// </summary>
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(p => p.CustomerId);
        /// <summary>
        /// Gets the CustomerId
        /// </summary>
        public System.Guid CustomerId
        {
            // No setter exists, so the id can only be placed by LoadProperty in the create paths,
            // in Fetch, or in the reader constructor. Every lazy-loaded collection below uses this
            // value as its key, and it is the WHERE key of the update and the id passed to the
            // delete procedures.
            get { return GetProperty(CustomerIdProperty); }
        }

        /// <summary>
        /// Name
        /// </summary>
        public static readonly PropertyInfo<System.String> NameProperty = RegisterProperty<System.String>(p => p.Name);
        /// <summary>
        /// Gets and sets the Name
        /// </summary>
        public System.String Name
        {
            // Read through GetProperty, which applies CSLA read authorization; the row loader and
            // the writers use LoadProperty and ReadProperty instead, which skip authorization.
            get { return GetProperty(NameProperty); }
            // SetProperty marks the object dirty and runs the rules attached to NameProperty,
            // which include the special-character rule AddRules registers with the text under
            // "97424" as its label.
            set { SetProperty(NameProperty, value); }
        }

        /// <summary>
        /// Description
        /// </summary>
        public static readonly PropertyInfo<System.String> DescriptionProperty = RegisterProperty<System.String>(p => p.Description);
        /// <summary>
        /// Gets and sets the Description
        /// </summary>
        public System.String Description
        {
            get { return GetProperty(DescriptionProperty); }
            // A value assigned here is checked by the special-character rule registered for
            // DescriptionProperty, labelled with the text under "98201".
            set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Business1Address
        /// </summary>
        public static readonly PropertyInfo<System.String> Business1AddressProperty = RegisterProperty<System.String>(p => p.Business1Address);
        /// <summary>
        /// Gets and sets the Business1Address
        /// </summary>
        public System.String Business1Address
        {
            // The first business address is labelled in its special-character rule by the first
            // entry of the captions list returned by the rules loader.
            get { return GetProperty(Business1AddressProperty); }
            set { SetProperty(Business1AddressProperty, value); }
        }

        /// <summary>
        /// Business1City
        /// </summary>
        public static readonly PropertyInfo<System.String> Business1CityProperty = RegisterProperty<System.String>(p => p.Business1City);
        /// <summary>
        /// Gets and sets the Business1City
        /// </summary>
        public System.String Business1City
        {
            get { return GetProperty(Business1CityProperty); }
            // Each of the three city properties gets its own special-character rule, but all three
            // share the label text under "98195".
            set { SetProperty(Business1CityProperty, value); }
        }

        /// <summary>
        /// Business1Province
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business1ProvinceProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business1Province);
        /// <summary>
        /// Gets and sets the Business1Province
        /// </summary>
        public IdentityField<System.Guid> Business1Province
        {
            // Holds a non-nullable Guid id; Fetch fills it from the Business1Province column
            // together with the Province1Name and Province1Abbr columns, and the writers send only
            // its Id.
            get { return GetProperty(Business1ProvinceProperty); }
            set { SetProperty(Business1ProvinceProperty, value); }
        }

        /// <summary>
        /// Business1Country
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.String>> Business1CountryProperty = RegisterProperty<IdentityField<System.String>>(p => p.Business1Country);
        /// <summary>
        /// Gets and sets the Business1Country
        /// </summary>
        public IdentityField<System.String> Business1Country
        {
            // A string-keyed code field. Fetch reads it with GetCodeField from Business1Country
            // and Country1Name, and insert and update send its Id as a string parameter.
            get { return GetProperty(Business1CountryProperty); }
            set { SetProperty(Business1CountryProperty, value); }
        }

        /// <summary>
        /// Business1Postal
        /// </summary>
        public static readonly PropertyInfo<System.String> Business1PostalProperty = RegisterProperty<System.String>(p => p.Business1Postal);
        /// <summary>
        /// Gets and sets the Business1Postal
        /// </summary>
        public System.String Business1Postal
        {
            get { return GetProperty(Business1PostalProperty); }
            // Each of the three postal properties gets a special-character rule, all labelled with
            // the text under "98196".
            set { SetProperty(Business1PostalProperty, value); }
        }

        /// <summary>
        /// Business2Address
        /// </summary>
        public static readonly PropertyInfo<System.String> Business2AddressProperty = RegisterProperty<System.String>(p => p.Business2Address);
        /// <summary>
        /// Gets and sets the Business2Address
        /// </summary>
        public System.String Business2Address
        {
            get { return GetProperty(Business2AddressProperty); }
            // The second address is labelled in its special-character rule by the second captions
            // entry, so the captions list must hold at least two items for this rule.
            set { SetProperty(Business2AddressProperty, value); }
        }

        /// <summary>
        /// Business2City
        /// </summary>
        public static readonly PropertyInfo<System.String> Business2CityProperty = RegisterProperty<System.String>(p => p.Business2City);
        /// <summary>
        /// Gets and sets the Business2City
        /// </summary>
        public System.String Business2City
        {
            get { return GetProperty(Business2CityProperty); }
            set { SetProperty(Business2CityProperty, value); }
        }

        /// <summary>
        /// Business2Province
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business2ProvinceProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business2Province);
        /// <summary>
        /// Gets and sets the Business2Province
        /// </summary>
        public IdentityField<System.Guid> Business2Province
        {
            get { return GetProperty(Business2ProvinceProperty); }
            // Same shape as Business1Province, read from Business2Province with the Province2Name
            // and Province2Abbr columns.
            set { SetProperty(Business2ProvinceProperty, value); }
        }

        /// <summary>
        /// Business2Country
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.String>> Business2CountryProperty = RegisterProperty<IdentityField<System.String>>(p => p.Business2Country);
        /// <summary>
        /// Gets and sets the Business2Country
        /// </summary>
        public IdentityField<System.String> Business2Country
        {
            get { return GetProperty(Business2CountryProperty); }
            set { SetProperty(Business2CountryProperty, value); }
        }

        /// <summary>
        /// Business2Postal
        /// </summary>
        public static readonly PropertyInfo<System.String> Business2PostalProperty = RegisterProperty<System.String>(p => p.Business2Postal);
        /// <summary>
        /// Gets and sets the Business2Postal
        /// </summary>
        public System.String Business2Postal
        {
            get { return GetProperty(Business2PostalProperty); }
            set { SetProperty(Business2PostalProperty, value); }
        }

        /// <summary>
        /// Business3Address
        /// </summary>
        public static readonly PropertyInfo<System.String> Business3AddressProperty = RegisterProperty<System.String>(p => p.Business3Address);
        /// <summary>
        /// Gets and sets the Business3Address
        /// </summary>
        public System.String Business3Address
        {
            get { return GetProperty(Business3AddressProperty); }
            // The third address uses the third captions entry as its label, which is why AddRules
            // needs at least three captions.
            set { SetProperty(Business3AddressProperty, value); }
        }

        /// <summary>
        /// Business3City
        /// </summary>
        public static readonly PropertyInfo<System.String> Business3CityProperty = RegisterProperty<System.String>(p => p.Business3City);
        /// <summary>
        /// Gets and sets the Business3City
        /// </summary>
        public System.String Business3City
        {
            get { return GetProperty(Business3CityProperty); }
            set { SetProperty(Business3CityProperty, value); }
        }

        /// <summary>
        /// Business3Province
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business3ProvinceProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business3Province);
        /// <summary>
        /// Gets and sets the Business3Province
        /// </summary>
        public IdentityField<System.Guid> Business3Province
        {
            get { return GetProperty(Business3ProvinceProperty); }
            set { SetProperty(Business3ProvinceProperty, value); }
        }

        /// <summary>
        /// Business3Country
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.String>> Business3CountryProperty = RegisterProperty<IdentityField<System.String>>(p => p.Business3Country);
        /// <summary>
        /// Gets and sets the Business3Country
        /// </summary>
        public IdentityField<System.String> Business3Country
        {
            // Same shape as Business1Country, read from Business3Country and Country3Name.
            get { return GetProperty(Business3CountryProperty); }
            set { SetProperty(Business3CountryProperty, value); }
        }

        /// <summary>
        /// Business3Postal
        /// </summary>
        public static readonly PropertyInfo<System.String> Business3PostalProperty = RegisterProperty<System.String>(p => p.Business3Postal);
        /// <summary>
        /// Gets and sets the Business3Postal
        /// </summary>
        public System.String Business3Postal
        {
            get { return GetProperty(Business3PostalProperty); }
            set { SetProperty(Business3PostalProperty, value); }
        }

        /// <summary>
        /// CustomerServicePhone
        /// </summary>
        public static readonly PropertyInfo<System.String> CustomerServicePhoneProperty = RegisterProperty<System.String>(p => p.CustomerServicePhone);
        /// <summary>
        /// Gets and sets the CustomerServicePhone
        /// </summary>
        public System.String CustomerServicePhone
        {
            get { return GetProperty(CustomerServicePhoneProperty); }
            // Each phone property from here through TollFreePhone has its own special-character
            // rule with its own label key; all of them share the text under "96211" as their third
            // rule argument.
            set { SetProperty(CustomerServicePhoneProperty, value); }
        }

        /// <summary>
        /// ExecutiveOfficePhone
        /// </summary>
        public static readonly PropertyInfo<System.String> ExecutiveOfficePhoneProperty = RegisterProperty<System.String>(p => p.ExecutiveOfficePhone);
        /// <summary>
        /// Gets and sets the ExecutiveOfficePhone
        /// </summary>
        public System.String ExecutiveOfficePhone
        {
            get { return GetProperty(ExecutiveOfficePhoneProperty); }
            set { SetProperty(ExecutiveOfficePhoneProperty, value); }
        }

        /// <summary>
        /// FaxPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> FaxPhoneProperty = RegisterProperty<System.String>(p => p.FaxPhone);
        /// <summary>
        /// Gets and sets the FaxPhone
        /// </summary>
        public System.String FaxPhone
        {
            get { return GetProperty(FaxPhoneProperty); }
            set { SetProperty(FaxPhoneProperty, value); }
        }

        /// <summary>
        /// HRPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> HRPhoneProperty = RegisterProperty<System.String>(p => p.HRPhone);
        /// <summary>
        /// Gets and sets the HRPhone
        /// </summary>
        public System.String HRPhone
        {
            get { return GetProperty(HRPhoneProperty); }
            set { SetProperty(HRPhoneProperty, value); }
        }

        /// <summary>
        /// MainPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> MainPhoneProperty = RegisterProperty<System.String>(p => p.MainPhone);
        /// <summary>
        /// Gets and sets the MainPhone
        /// </summary>
        public System.String MainPhone
        {
            get { return GetProperty(MainPhoneProperty); }
            set { SetProperty(MainPhoneProperty, value); }
        }

        /// <summary>
        /// MarketingPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> MarketingPhoneProperty = RegisterProperty<System.String>(p => p.MarketingPhone);
        /// <summary>
        /// Gets and sets the MarketingPhone
        /// </summary>
        public System.String MarketingPhone
        {
            get { return GetProperty(MarketingPhoneProperty); }
            set { SetProperty(MarketingPhoneProperty, value); }
        }

        /// <summary>
        /// OtherPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> OtherPhoneProperty = RegisterProperty<System.String>(p => p.OtherPhone);
        /// <summary>
        /// Gets and sets the OtherPhone
        /// </summary>
        public System.String OtherPhone
        {
            get { return GetProperty(OtherPhoneProperty); }
            set { SetProperty(OtherPhoneProperty, value); }
        }

        /// <summary>
        /// SalesPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> SalesPhoneProperty = RegisterProperty<System.String>(p => p.SalesPhone);
        /// <summary>
        /// Gets and sets the SalesPhone
        /// </summary>
        public System.String SalesPhone
        {
            get { return GetProperty(SalesPhoneProperty); }
            set { SetProperty(SalesPhoneProperty, value); }
        }

        /// <summary>
        /// SecurityPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> SecurityPhoneProperty = RegisterProperty<System.String>(p => p.SecurityPhone);
        /// <summary>
        /// Gets and sets the SecurityPhone
        /// </summary>
        public System.String SecurityPhone
        {
            get { return GetProperty(SecurityPhoneProperty); }
            set { SetProperty(SecurityPhoneProperty, value); }
        }

        /// <summary>
        /// TechnicalSupportPhone
        /// </summary>
        public static readonly PropertyInfo<System.String> TechnicalSupportPhoneProperty = RegisterProperty<System.String>(p => p.TechnicalSupportPhone);
        /// <summary>
        /// Gets and sets the TechnicalSupportPhone
        /// </summary>
        public System.String TechnicalSupportPhone
        {
            get { return GetProperty(TechnicalSupportPhoneProperty); }
            set { SetProperty(TechnicalSupportPhoneProperty, value); }
        }

        /// <summary>
        /// TollFreePhone
        /// </summary>
        public static readonly PropertyInfo<System.String> TollFreePhoneProperty = RegisterProperty<System.String>(p => p.TollFreePhone);
        /// <summary>
        /// Gets and sets the TollFreePhone
        /// </summary>
        public System.String TollFreePhone
        {
            get { return GetProperty(TollFreePhoneProperty); }
            set { SetProperty(TollFreePhoneProperty, value); }
        }

        /// <summary>
        /// WebSite
        /// </summary>
        public static readonly PropertyInfo<System.String> WebSiteProperty = RegisterProperty<System.String>(p => p.WebSite);
        /// <summary>
        /// Gets and sets the WebSite
        /// </summary>
        public System.String WebSite
        {
            get { return GetProperty(WebSiteProperty); }
            // AddRules registers no special-character rule for WebSite; any check on it comes only
            // from the metadata rules.
            set { SetProperty(WebSiteProperty, value); }
        }

        /// <summary>
        /// IndustryType
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> IndustryTypeProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.IndustryType);
        /// <summary>
        /// Gets and sets the IndustryType
        /// </summary>
        public IdentityField<System.Guid?> IndustryType
        {
            get { return GetProperty(IndustryTypeProperty); }
            // A nullable-Guid identity field read with GetNullableIdentityField from IndustryType
            // and IndustryTypeDesc; insert and update send only its Id.
            set { SetProperty(IndustryTypeProperty, value); }
        }

        /// <summary>
        /// AccountManagerId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> AccountManagerIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.AccountManagerId);
        /// <summary>
        /// Gets and sets the AccountManagerId
        /// </summary>
        public IdentityField<System.Guid?> AccountManagerId
        {
            get { return GetProperty(AccountManagerIdProperty); }
            // Read with the AccountManagerName and AccountManagerAltName columns alongside the id.
            set { SetProperty(AccountManagerIdProperty, value); }
        }

        /// <summary>
        /// SalesRepId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> SalesRepIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.SalesRepId);
        /// <summary>
        /// Gets and sets the SalesRepId
        /// </summary>
        public IdentityField<System.Guid?> SalesRepId
        {
            get { return GetProperty(SalesRepIdProperty); }
            // DataPortal_Create for a lead fills this only when the criteria's sales-rep string is
            // not blank after trimming.
            set { SetProperty(SalesRepIdProperty, value); }
        }

        /// <summary>
        /// AccountType
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> AccountTypeProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.AccountType);
        /// <summary>
        /// Gets and sets the AccountType
        /// </summary>
        public IdentityField<System.Guid?> AccountType
        {
            get { return GetProperty(AccountTypeProperty); }
            // A lookup id read together with its AccountTypeDesc column; only the Id is written
            // back.
            set { SetProperty(AccountTypeProperty, value); }
        }

        /// <summary>
        /// CustomerStatus
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> CustomerStatusProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.CustomerStatus);
        /// <summary>
        /// Gets and sets the CustomerStatus
        /// </summary>
        public IdentityField<System.Guid?> CustomerStatus
        {
            get { return GetProperty(CustomerStatusProperty); }
            // A lookup id read together with CustomerStatusDesc; only the Id is written back.
            set { SetProperty(CustomerStatusProperty, value); }
        }

        /// <summary>
        /// SalesRegion
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> SalesRegionProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.SalesRegion);
        /// <summary>
        /// Gets and sets the SalesRegion
        /// </summary>
        public IdentityField<System.Guid?> SalesRegion
        {
            get { return GetProperty(SalesRegionProperty); }
            // A lookup id read together with SalesRegionDesc; only the Id is written back.
            set { SetProperty(SalesRegionProperty, value); }
        }

        /// <summary>
        /// AllowEngagement
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> AllowEngagementProperty = RegisterProperty<System.Boolean>(p => p.AllowEngagement);
        /// <summary>
        /// Gets and sets the AllowEngagement
        /// </summary>
        public System.Boolean AllowEngagement
        {
            get { return GetProperty(AllowEngagementProperty); }
            // New customers start with true from InitializeReferenceTypeProperties; a fetch
            // overwrites it with the row value.
            set { SetProperty(AllowEngagementProperty, value); }
        }

        /// <summary>
        /// AvailableToAll
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> AvailableToAllProperty = RegisterProperty<System.Boolean>(p => p.AvailableToAll);
        /// <summary>
        /// Gets and sets the AvailableToAll
        /// </summary>
        public System.Boolean AvailableToAll
        {
            get { return GetProperty(AvailableToAllProperty); }
            // New customers start with true. ValidateAvailableToRule fails when this is false and
            // CustomerAvailableToEntities is empty, so clearing it requires at least one
            // available-to entry.
            set { SetProperty(AvailableToAllProperty, value); }
        }

        /// <summary>
        /// UserDefinedCustomerId
        /// </summary>
        public static readonly PropertyInfo<System.String> UserDefinedCustomerIdProperty = RegisterProperty<System.String>(p => p.UserDefinedCustomerId);
        /// <summary>
        /// Gets and sets the UserDefinedCustomerId
        /// </summary>
        public System.String UserDefinedCustomerId
        {
            get { return GetProperty(UserDefinedCustomerIdProperty); }
            // A free-text identifier; AddRules registers no special-character rule for it.
            set { SetProperty(UserDefinedCustomerIdProperty, value); }
        }

        /// <summary>
        /// CampaignId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> CampaignIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.CampaignId);
        /// <summary>
        /// Gets and sets the CampaignId
        /// </summary>
        public IdentityField<System.Guid?> CampaignId
        {
            get { return GetProperty(CampaignIdProperty); }
            // A lookup id read together with the CampaignName column; only the Id is written back.
            set { SetProperty(CampaignIdProperty, value); }
        }

        /// <summary>
        /// TelemarketerId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> TelemarketerIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.TelemarketerId);
        /// <summary>
        /// Gets and sets the TelemarketerId
        /// </summary>
        public IdentityField<System.Guid?> TelemarketerId
        {
            get { return GetProperty(TelemarketerIdProperty); }
            // ValidateTelemarkerRule requires this to hold a non-null, non-empty Guid whenever
            // SalesStatus has the code "P". The lead factory fills it when its telemarketer string
            // is not blank.
            set { SetProperty(TelemarketerIdProperty, value); }
        }

        /// <summary>
        /// Qualified
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> QualifiedProperty = RegisterProperty<System.Boolean>(p => p.Qualified);
        /// <summary>
        /// Gets and sets the Qualified
        /// </summary>
        public System.Boolean Qualified
        {
            get { return GetProperty(QualifiedProperty); }
            // A flag read from the Qualified column and written back unchanged by insert and
            // update.
            set { SetProperty(QualifiedProperty, value); }
        }

        /// <summary>
        /// SalesStatus
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.String>> SalesStatusProperty = RegisterProperty<IdentityField<System.String>>(p => p.SalesStatus);
        /// <summary>
        /// Gets and sets the SalesStatus
        /// </summary>
        public IdentityField<System.String> SalesStatus
        {
            get { return GetProperty(SalesStatusProperty); }
            // Its Id is compared with the snapshot in OriginalValues during insert and update, and
            // a difference adds a sales-status history item. AddRules also limits it to 3
            // characters.
            set { SetProperty(SalesStatusProperty, value); }
        }

        /// <summary>
        /// CreatedOn
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets and sets the CreatedOn
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            // Fetch loads it, but neither insert nor update sends a CreatedOn parameter.
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// CreatedBy
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets CreatedBy
        /// </summary>
        public IdentityField<System.Guid> CreatedBy
        {
            // No setter; DataPortal_Insert fills it from the logged-in user just before writing,
            // and the update statement never touches the CreatedBy column.
            get { return GetProperty(CreatedByProperty); }
        }

        /// <summary>
        /// UpdatedOn
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// Gets and sets the UpdatedOn
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            // The update statement sets the UpdatedOn column with the database's getDate(), so a
            // value assigned here is not written.
            set { SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// UpdatedBy
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets UpdatedBy
        /// </summary>
        public IdentityField<System.Guid?> UpdatedBy
        {
            // No public setter; insert, update and delete each reload it from the LoggedInUser
            // entry of the global context before the database call.
            get { return GetProperty(UpdatedByProperty); }
        }

        /// <summary>
        /// Deleted
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> DeletedProperty = RegisterProperty<System.Boolean>(p => p.Deleted);
        /// <summary>
        /// Gets and sets the Deleted
        /// </summary>
        public System.Boolean Deleted
        {
            get { return GetProperty(DeletedProperty); }
            // Loaded from the Deleted column; neither insert nor update sends it.
            set { SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Reference
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> ReferenceProperty = RegisterProperty<System.Boolean>(p => p.Reference);
        /// <summary>
        /// Gets and sets the Reference
        /// </summary>
        public System.Boolean Reference
        {
            get { return GetProperty(ReferenceProperty); }
            // A flag read from the Reference column and written back unchanged.
            set { SetProperty(ReferenceProperty, value); }
        }

        /// <summary>
        /// Employees
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> EmployeesProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.Employees);
        /// <summary>
        /// Gets and sets the Employees
        /// </summary>
        public IdentityField<System.Guid?> Employees
        {
            get { return GetProperty(EmployeesProperty); }
            // Despite holding a count-like name, this is a nullable-Guid lookup id read together
            // with the EmployeesDesc column.
            set { SetProperty(EmployeesProperty, value); }
        }

        /// <summary>
        /// AnnualRevenue
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> AnnualRevenueProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.AnnualRevenue);
        /// <summary>
        /// Gets and sets the AnnualRevenue
        /// </summary>
        public IdentityField<System.Guid?> AnnualRevenue
        {
            get { return GetProperty(AnnualRevenueProperty); }
            // Also a nullable-Guid lookup id, read together with AnnualRevenueDesc, not a number.
            set { SetProperty(AnnualRevenueProperty, value); }
        }

        /// <summary>
        /// Business1AddressLine2
        /// </summary>
        public static readonly PropertyInfo<System.String> Business1AddressLine2Property = RegisterProperty<System.String>(p => p.Business1AddressLine2);
        /// <summary>
        /// Gets and sets the Business1AddressLine2
        /// </summary>
        public System.String Business1AddressLine2
        {
            get { return GetProperty(Business1AddressLine2Property); }
            // The second and third address lines of all three addresses are plain strings with no
            // special-character rule of their own.
            set { SetProperty(Business1AddressLine2Property, value); }
        }

        /// <summary>
        /// Business1AddressLine3
        /// </summary>
        public static readonly PropertyInfo<System.String> Business1AddressLine3Property = RegisterProperty<System.String>(p => p.Business1AddressLine3);
        /// <summary>
        /// Gets and sets the Business1AddressLine3
        /// </summary>
        public System.String Business1AddressLine3
        {
            get { return GetProperty(Business1AddressLine3Property); }
            set { SetProperty(Business1AddressLine3Property, value); }
        }

        /// <summary>
        /// Business2AddressLine2
        /// </summary>
        public static readonly PropertyInfo<System.String> Business2AddressLine2Property = RegisterProperty<System.String>(p => p.Business2AddressLine2);
        /// <summary>
        /// Gets and sets the Business2AddressLine2
        /// </summary>
        public System.String Business2AddressLine2
        {
            get { return GetProperty(Business2AddressLine2Property); }
            set { SetProperty(Business2AddressLine2Property, value); }
        }

        /// <summary>
        /// Business2AddressLine3
        /// </summary>
        public static readonly PropertyInfo<System.String> Business2AddressLine3Property = RegisterProperty<System.String>(p => p.Business2AddressLine3);
        /// <summary>
        /// Gets and sets the Business2AddressLine3
        /// </summary>
        public System.String Business2AddressLine3
        {
            get { return GetProperty(Business2AddressLine3Property); }
            set { SetProperty(Business2AddressLine3Property, value); }
        }

        /// <summary>
        /// Business3AddressLine2
        /// </summary>
        public static readonly PropertyInfo<System.String> Business3AddressLine2Property = RegisterProperty<System.String>(p => p.Business3AddressLine2);
        /// <summary>
        /// Gets and sets the Business3AddressLine2
        /// </summary>
        public System.String Business3AddressLine2
        {
            get { return GetProperty(Business3AddressLine2Property); }
            set { SetProperty(Business3AddressLine2Property, value); }
        }

        /// <summary>
        /// Business3AddressLine3
        /// </summary>
        public static readonly PropertyInfo<System.String> Business3AddressLine3Property = RegisterProperty<System.String>(p => p.Business3AddressLine3);
        /// <summary>
        /// Gets and sets the Business3AddressLine3
        /// </summary>
        public System.String Business3AddressLine3
        {
            get { return GetProperty(Business3AddressLine3Property); }
            set { SetProperty(Business3AddressLine3Property, value); }
        }

        /// <summary>
        /// SANSurveyCustomer
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> SanSurveyCustomerProperty = RegisterProperty<System.Boolean>(p => p.SANSurveyCustomer);
        /// <summary>
        /// Gets and sets the SANSurveyCustomer
        /// </summary>
        public System.Boolean SANSurveyCustomer
        {
            get { return GetProperty(SanSurveyCustomerProperty); }
            // The backing PropertyInfo is named SanSurveyCustomerProperty while the property and
            // column use the SANSurveyCustomer spelling.
            set { SetProperty(SanSurveyCustomerProperty, value); }
        }

        /// <summary>
        /// AllowReportCard
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> AllowReportCardProperty = RegisterProperty<System.Boolean>(p => p.AllowReportCard);
        /// <summary>
        /// Gets and sets the AllowReportCard
        /// </summary>
        public System.Boolean AllowReportCard
        {
            get { return GetProperty(AllowReportCardProperty); }
            // A flag read from AllowReportCard and written back unchanged.
            set { SetProperty(AllowReportCardProperty, value); }
        }

        /// <summary>
        /// ParentCustomerId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> ParentCustomerIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.ParentCustomerId);
        /// <summary>
        /// Gets and sets the ParentCustomerId
        /// </summary>
        public IdentityField<System.Guid?> ParentCustomerId
        {
            get { return GetProperty(ParentCustomerIdProperty); }
            // Filled from the second result set of the fetch, not from the main customer row, and
            // set to a null id when that set is empty. Insert and update write its Id.
            set { SetProperty(ParentCustomerIdProperty, value); }
        }

        /// <summary>
        /// ParentAvailableToAll
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<System.Boolean>> ParentAvailableToAllProperty = RegisterProperty<System.Nullable<System.Boolean>>(p => p.ParentAvailableToAll);
        /// <summary>
        /// Gets and sets the ParentAvailableToAll
        /// </summary>
        public System.Nullable<System.Boolean> ParentAvailableToAll
        {
            get { return GetProperty(ParentAvailableToAllProperty); }
            // Also from the second result set; defaults to true when the customer has no parent
            // row.
            set { SetProperty(ParentAvailableToAllProperty, value); }
        }

        /// <summary>
        /// ParentAvailableTo
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<System.Int32>> ParentAvailableToProperty = RegisterProperty<System.Nullable<System.Int32>>(p => p.ParentAvailableTo);
        /// <summary>
        /// Gets the ParentAvailableTo
        /// </summary>
        public System.Nullable<System.Int32> ParentAvailableTo
        {
            // Read-only and never written back; it defaults to 0 when the second result set is
            // empty.
            get { return GetProperty(ParentAvailableToProperty); }
        }

        /// <summary>
        /// ParentCustAccess
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<System.Boolean>> ParentCustAccessProperty = RegisterProperty<System.Nullable<System.Boolean>>(p => p.ParentCustAccess);
        /// <summary>
        /// Gets the ParentCustAccess
        /// </summary>
        public System.Nullable<System.Boolean> ParentCustAccess
        {
            // Read-only; the fetch converts an integer column to a boolean, so any nonzero value
            // such as 2 becomes true.
            get { return GetProperty(ParentCustAccessProperty); }
        }

        /// <summary>
        /// ChildCount
        /// </summary>
        public static readonly PropertyInfo<System.Decimal> ChildCountProperty = RegisterProperty<System.Decimal>(p => p.ChildCount);
        /// <summary>
        /// Gets and sets the ChildCount
        /// </summary>
        public System.Decimal ChildCount
        {
            get { return GetProperty(ChildCountProperty); }
            // A decimal read from ChildCount and written back as a decimal parameter.
            set { SetProperty(ChildCountProperty, value); }
        }

        /// <summary>
        /// AlternateName
        /// </summary>
        public static readonly PropertyInfo<System.String> AlternateNameProperty = RegisterProperty<System.String>(p => p.AlternateName);
        /// <summary>
        /// Gets and sets the AlternateName
        /// </summary>
        public System.String AlternateName
        {
            get { return GetProperty(AlternateNameProperty); }
            // Checked by a special-character rule labelled with the text under "97667".
            set { SetProperty(AlternateNameProperty, value); }
        }

        /// <summary>
        /// FullName
        /// </summary>
        public static readonly PropertyInfo<System.String> FullNameProperty = RegisterProperty<System.String>(p => p.FullName);
        /// <summary>
        /// Gets and sets the FullName
        /// </summary>
        public System.String FullName
        {
            get { return GetProperty(FullNameProperty); }
            // Loaded from the FullName column but sent by neither insert nor update.
            set { SetProperty(FullNameProperty, value); }
        }

        /// <summary>
        /// Lcid
        /// </summary>
        public static readonly PropertyInfo<System.Int16> LcidProperty = RegisterProperty<System.Int16>(p => p.Lcid);
        /// <summary>
        /// Gets and sets the Lcid
        /// </summary>
        public System.Int16 Lcid
        {
            get { return GetProperty(LcidProperty); }
            // Written through a parameter spelled @LCID, while the property and reader column are
            // spelled Lcid.
            set { SetProperty(LcidProperty, value); }
        }

        /// <summary>
        /// TaxExempt
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> TaxExemptProperty = RegisterProperty<System.Boolean>(p => p.TaxExempt);
        /// <summary>
        /// Gets and sets the TaxExempt
        /// </summary>
        public System.Boolean TaxExempt
        {
            get { return GetProperty(TaxExemptProperty); }
            // ValidateTaxExemptRule fails when this is true and TaxExemptID is blank after
            // trimming.
            set { SetProperty(TaxExemptProperty, value); }
        }

        /// <summary>
        /// TaxExemptID
        /// </summary>
        public static readonly PropertyInfo<System.String> TaxExemptIdProperty = RegisterProperty<System.String>(p => p.TaxExemptID);
        /// <summary>
        /// Gets and sets the TaxExemptID
        /// </summary>
        public System.String TaxExemptID
        {
            get { return GetProperty(TaxExemptIdProperty); }
            // Must carry non-whitespace text whenever TaxExempt is true.
            set { SetProperty(TaxExemptIdProperty, value); }
        }

        /// <summary>
        /// Business1WorkLocationGroupId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business1WorkLocationGroupIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business1WorkLocationGroupId);
        /// <summary>
        /// Gets and sets the Business1WorkLocationGroupId
        /// </summary>
        public IdentityField<System.Guid> Business1WorkLocationGroupId
        {
            get { return GetProperty(Business1WorkLocationGroupIdProperty); }
            // Unlike most other lookup fields, the work-location ids use non-nullable
            // IdentityField<Guid> and are read with GetIdentityField plus a name column.
            set { SetProperty(Business1WorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Business1WorkLocationId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business1WorkLocationIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business1WorkLocationId);
        /// <summary>
        /// Gets and sets the Business1WorkLocationId
        /// </summary>
        public IdentityField<System.Guid> Business1WorkLocationId
        {
            get { return GetProperty(Business1WorkLocationIdProperty); }
            set { SetProperty(Business1WorkLocationIdProperty, value); }
        }

        /// <summary>
        /// Business2WorkLocationGroupId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business2WorkLocationGroupIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business2WorkLocationGroupId);
        /// <summary>
        /// Gets and sets the Business2WorkLocationGroupId
        /// </summary>
        public IdentityField<System.Guid> Business2WorkLocationGroupId
        {
            get { return GetProperty(Business2WorkLocationGroupIdProperty); }
            set { SetProperty(Business2WorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Business2WorkLocationId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business2WorkLocationIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business2WorkLocationId);
        /// <summary>
        /// Gets and sets the Business2WorkLocationId
        /// </summary>
        public IdentityField<System.Guid> Business2WorkLocationId
        {
            get { return GetProperty(Business2WorkLocationIdProperty); }
            set { SetProperty(Business2WorkLocationIdProperty, value); }
        }

        /// <summary>
        /// Business3WorkLocationGroupId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business3WorkLocationGroupIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business3WorkLocationGroupId);
        /// <summary>
        /// Gets and sets the Business3WorkLocationGroupId
        /// </summary>
        public IdentityField<System.Guid> Business3WorkLocationGroupId
        {
            get { return GetProperty(Business3WorkLocationGroupIdProperty); }
            set { SetProperty(Business3WorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Business3WorkLocationId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> Business3WorkLocationIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.Business3WorkLocationId);
        /// <summary>
        /// Gets and sets the Business3WorkLocationId
        /// </summary>
        public IdentityField<System.Guid> Business3WorkLocationId
        {
            get { return GetProperty(Business3WorkLocationIdProperty); }
            set { SetProperty(Business3WorkLocationIdProperty, value); }
        }

        /// <summary>
        /// UserMetaTags
        /// </summary>
        public static readonly PropertyInfo<System.String> UserMetaTagsProperty = RegisterProperty<System.String>(p => p.UserMetaTags);
        /// <summary>
        /// Gets and sets the UserMetaTags
        /// </summary>
        public System.String UserMetaTags
        {
            get { return GetProperty(UserMetaTagsProperty); }
            // Free-text tags copied straight between the property and the UserMetaTags column.
            set { SetProperty(UserMetaTagsProperty, value); }
        }

        /// <summary>
        /// SystemMetaTags
        /// </summary>
        public static readonly PropertyInfo<System.String> SystemMetaTagsProperty = RegisterProperty<System.String>(p => p.SystemMetaTags);
        /// <summary>
        /// Gets and sets the SystemMetaTags
        /// </summary>
        public System.String SystemMetaTags
        {
            get { return GetProperty(SystemMetaTagsProperty); }
            // Free-text tags copied straight between the property and the SystemMetaTags column.
            set { SetProperty(SystemMetaTagsProperty, value); }
        }

        /// <summary>
        /// StaffingVendor
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> StaffingVendorProperty = RegisterProperty<System.Boolean>(p => p.StaffingVendor);
        /// <summary>
        /// Gets and sets the StaffingVendor
        /// </summary>
        public System.Boolean StaffingVendor
        {
            get { return GetProperty(StaffingVendorProperty); }
            // A flag read from StaffingVendor and written back unchanged.
            set { SetProperty(StaffingVendorProperty, value); }
        }

        /// <summary>
        /// VATRegNumber
        /// </summary>
        public static readonly PropertyInfo<System.String> VatRegNumberProperty = RegisterProperty<System.String>(p => p.VATRegNumber);
        /// <summary>
        /// Gets and sets the VATRegNumber
        /// </summary>
        public System.String VATRegNumber
        {
            get { return GetProperty(VatRegNumberProperty); }
            // The backing PropertyInfo is named VatRegNumberProperty while the property and column
            // use VATRegNumber.
            set { SetProperty(VatRegNumberProperty, value); }
        }

        /// <summary>
        /// Gets the TeamFolders.
        /// </summary>
        public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);
        /// <summary>
        /// TeamFolders with lazy load.
        /// </summary>
        public TeamFolderEntityList TeamFolders
        {
            get
            {
                // FieldExists stays false until a value has been loaded, so the database call
                // happens only on the first read of this instance; later reads return the stored
                // list.
                if (!FieldManager.FieldExists(TeamFoldersProperty))
                {
                    // The list is fetched with the entity code "CUS" and this customer's id;
                    // ReadProperty reads the id without an authorization check. The same code is
                    // passed to UDF_DeleteEntities on delete.
                    LoadProperty(TeamFoldersProperty, TeamFolderEntityList.GetTeamFoldersByEntity("CUS", this.ReadProperty(CustomerIdProperty)));
                    // Raises change notification so bound views see the newly loaded list.
                    OnPropertyChanged(TeamFoldersProperty);
                }
                return GetProperty(TeamFoldersProperty);
            }
        }

        /// <summary>
        /// Gets MetaData
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get 
            {
                // Builds a new MetadataCache on every read and asks it for the "CustomerEntity"
                // entry, the same type name the rules loader receives.
                return new MetadataCache().Get("CustomerEntity");
            }
        }

        /// <summary>
        /// Gets the attachments to the Customer.
        /// </summary>
        public static readonly PropertyInfo<KnowledgeManagementAttachmentList> AttachmentsProperty = RegisterProperty<KnowledgeManagementAttachmentList>(p => p.CustomerAttachments);
        /// <summary>
        /// Knowledge management attachments for Customer lazy loaded
        /// </summary>
        public KnowledgeManagementAttachmentList CustomerAttachments
        {
            get
            {
                // Loaded once per instance, keyed by the entity name "CUSTOMER" rather than the
                // "CUS" code used for team folders.
                if (!FieldManager.FieldExists(AttachmentsProperty))
                {
                    LoadProperty(AttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("CUSTOMER", this.ReadProperty(CustomerIdProperty)));
                    OnPropertyChanged(AttachmentsProperty);
                }
                return GetProperty(AttachmentsProperty);
            }
            //No default setter, use ony lazy load for property
        }

        /// <summary>
        /// Gets and sets the Subsidiary Clients collection.
        /// </summary>
        public static readonly PropertyInfo<CustomerSubsidiaryList> SubsidiaryClientsProperty = RegisterProperty<CustomerSubsidiaryList>(p => p.SubsidiaryClients);
        /// <summary>
        /// Gets and sets the Subsidiary Clients collection.
        /// </summary>
        public CustomerSubsidiaryList SubsidiaryClients
        {
            get
            {
                // Subsidiary customers are loaded once, by this customer's id, on first access.
                if (!FieldManager.FieldExists(SubsidiaryClientsProperty))
                {
                    LoadProperty(SubsidiaryClientsProperty, CustomerSubsidiaryList.GetSubsidiaryClients(this.ReadProperty(CustomerIdProperty)));
                    OnPropertyChanged(SubsidiaryClientsProperty);
                }
                return GetProperty(SubsidiaryClientsProperty);
            }
        }

        /// <summary>
        /// Gets and sets the Contacts collection.
        /// </summary>
        public static readonly PropertyInfo<CustomerContactList> ContactsProperty = RegisterProperty<CustomerContactList>(p => p.Contacts);
        /// <summary>
        /// Gets and sets the Contacts collection.
        /// </summary>
        public CustomerContactList Contacts
        {
            get
            { 
                // Contacts are loaded once, by this customer's id, on first access.
                if (!FieldManager.FieldExists(ContactsProperty))
                {
                    LoadProperty(ContactsProperty, CustomerContactList.GetContacts(this.ReadProperty(CustomerIdProperty)));
                    OnPropertyChanged(ContactsProperty);
                }
                return GetProperty(ContactsProperty);
            }
        }

        /// <summary>
        /// Gets and sets the Related Opportunities collection.
        /// </summary>
        public static readonly PropertyInfo<CustomerOpportunityList> RelatedOpportunitiesProperty = RegisterProperty<CustomerOpportunityList>(p => p.RelatedOpportunities);
        /// <summary>
        /// Gets and sets the Related Opportunities collection.
        /// </summary>
        public CustomerOpportunityList RelatedOpportunities
        {
            get
            {
                // Related opportunities are loaded once, by this customer's id, on first access.
                if (!FieldManager.FieldExists(RelatedOpportunitiesProperty))
                {
                    LoadProperty(RelatedOpportunitiesProperty, CustomerOpportunityList.GetRelatedOpportunities(this.ReadProperty(CustomerIdProperty)));
                    OnPropertyChanged(RelatedOpportunitiesProperty);
                }
                return GetProperty(RelatedOpportunitiesProperty);
            }
        }

        /// <summary>
        /// Gets and sets the Related Engagements collection.
        /// </summary>
        public static readonly PropertyInfo<CustomerEngagementList> RelatedEngagementsProperty = RegisterProperty<CustomerEngagementList>(p => p.RelatedEngagements);
        /// <summary>
        /// Gets and sets the Related Engagements collection.
        /// </summary>
        public CustomerEngagementList RelatedEngagements
        {
            get
            {
                if (!FieldManager.FieldExists(RelatedEngagementsProperty))
                {
                    // Passes an empty string as the second argument of GetRelatedEngagements
                    // together with the customer id.
                    LoadProperty(RelatedEngagementsProperty, CustomerEngagementList.GetRelatedEngagements(this.ReadProperty(CustomerIdProperty), ""));
                    OnPropertyChanged(RelatedEngagementsProperty);
                }
                return GetProperty(RelatedEngagementsProperty);
            }
        }

        /// <summary>
        /// CustomerSalesStatusHistories
        /// </summary>
        public static readonly PropertyInfo<CustomerSalesStatusHistoryEntityList> CustomerSalesStatusHistoriesProperty = RegisterProperty<CustomerSalesStatusHistoryEntityList>(p => p.CustomerSalesStatusHistories);
        /// <summary>
        /// Gets and sets the CustomerSalesStatusHistories
        /// </summary>
        public CustomerSalesStatusHistoryEntityList CustomerSalesStatusHistories
        {
            // Not lazy: InitializeLists gives new objects an empty list and the fetch fills it
            // from the third result set. Insert and update add a history item here when the sales
            // status has changed.
            get { return GetProperty(CustomerSalesStatusHistoriesProperty); }
            set { SetProperty(CustomerSalesStatusHistoriesProperty, value); }
        }

        /// <summary>
        /// CustomerBillingOffices
        /// </summary>
        public static readonly PropertyInfo<CustomerBillingOfficeEntityList> CustomerBillingOfficesProperty = RegisterProperty<CustomerBillingOfficeEntityList>(p => p.CustomerBillingOffices);
        /// <summary>
        /// Gets and sets the CustomerBillingOffices
        /// </summary>
        public CustomerBillingOfficeEntityList CustomerBillingOffices
        {
            // Not lazy: an empty list for new objects, or the fourth result set of the fetch.
            get { return GetProperty(CustomerBillingOfficesProperty); }
            set { SetProperty(CustomerBillingOfficesProperty, value); }
        }

        /// <summary>
        /// CustomerAvailableToEntities
        /// </summary>
        public static readonly PropertyInfo<CustomerAvailableToEntityList> CustomerAvailableToEntitiesProperty = RegisterProperty<CustomerAvailableToEntityList>(p => p.CustomerAvailableToEntities);
        /// <summary>
        /// Gets and sets the CustomerAvailableToEntities
        /// </summary>
        public CustomerAvailableToEntityList CustomerAvailableToEntities
        {
            // Not lazy: an empty list for new objects, or the fifth result set of the fetch.
            // ValidateAvailableToRule reads its Count, so it must be loaded before rules run.
            get { return GetProperty(CustomerAvailableToEntitiesProperty); }
            set { SetProperty(CustomerAvailableToEntitiesProperty, value); }
        }

        /// <summary>
        /// CustomerVendors
        /// </summary>
        public static readonly PropertyInfo<CustomerVendorEntityList> CustomerVendorProperty = 
            RegisterProperty<CustomerVendorEntityList>(p => p.CustomerVendors);
        /// <summary>
        /// Gets and sets the CustomerVendors
        /// </summary>
        public CustomerVendorEntityList CustomerVendors
        {
            // Not lazy: an empty list for new objects, or the sixth result set of the fetch.
            get { return GetProperty(CustomerVendorProperty); }
            set { SetProperty(CustomerVendorProperty, value); }
        }

        /// <summary>
        /// CustomerHistories
        /// </summary>
        public static readonly PropertyInfo<CustomerHistoryEntityList> CustomerHistoriesProperty = RegisterProperty<CustomerHistoryEntityList>(p => p.Histories);
        /// <summary>
        /// Gets Histories of the customer.
        /// </summary>
        public CustomerHistoryEntityList Histories
        {
            get 
            { 
                // Loaded on first access with 0 as the second argument. The trace-history methods
                // add to this list, so insert and update load it if it was not already loaded.
                if (!FieldManager.FieldExists(CustomerHistoriesProperty))
                {
                    LoadProperty(CustomerHistoriesProperty, CustomerHistoryEntityList.GetHistories(this.ReadProperty(CustomerIdProperty), 0));
                    OnPropertyChanged(CustomerHistoriesProperty);
                }
                return GetProperty(CustomerHistoriesProperty); 
            }
        }

        /// <summary>
        /// HistoryComment
        /// </summary>
        public static readonly PropertyInfo<System.String> HistoryCommentProperty = RegisterProperty<System.String>(p => p.HistoryComment);
        /// <summary>
        /// Gets and sets the HistoryComment.
        /// </summary>
        public System.String HistoryComment
        {
            // Not a column of the customer row; its value is copied into the Comments of each
            // trace history item created by insert or update.
            get { return GetProperty(HistoryCommentProperty); }
            set { SetProperty(HistoryCommentProperty, value); }
        }

        #endregion Property Implementations

        #endregion Public Properties

        #region Business Rules Loading

        /// <summary>
        /// Custom rules are added in this method.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Keeps any rules the base class defines before adding the customer-specific ones.
            base.AddBusinessRules();

            // Page-content keys that the loader command resolves in one call. Several of them
            // ("92411", "93812", "95816", "64466", "75338") are fetched again separately by the
            // nested rules and trace methods, so changing a text key means updating both places.
            var list = new MobileList<string>
                {
                    "91601",
                    "92411",
                    "93812",
                    "86394",
                    "96211",
                    "95816",
                    "97424",
                    "97667",
                    "98195",
                    "98196",
                    "70095",
                    "98198",
                    "79162",
                    "60079",
                    "98199",
                    "70246",
                    "75114",
                    "76174",
                    "60080",
                    "70709",
                    "98200",
                    "98201",
                    "64466",
                    "75338"
                };
            // Returns the page-content texts for the keys, the metadata for "CustomerEntity", and
            // a captions list, all of which AddRules consumes.
            var customerDbRuleValues = CustomerBusinessRulesLoaderCommand.Execute(list, "CustomerEntity");

            // Each of the three parts may be null; AddRules skips the metadata rules or the custom
            // rules accordingly.
            AddRules(customerDbRuleValues.PageContent, customerDbRuleValues.MetaData, customerDbRuleValues.Captions);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData, CaptionsNameValueList captions)
        {
            // With no metadata, no metadata-driven rules are added, but the custom rules below
            // still depend only on the page content.
            if (metaData != null)
            {
                // Registers the rules described by metadata onto this type's BusinessRules, with
                // FieldManager supplied alongside.
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
                
            // When the page content did not load, none of the rules below are added, including the
            // three object rules that fetch their own text, so validation then relies on metadata
            // rules alone.
            if (pc != null)
            {
                // Caps SalesStatus at 3 characters, passing the text under "86394" as the rule's
                // second argument.
                BusinessRules.AddRule(new StringMaxLengthRule(SalesStatusProperty,
                                                                pc.GetPageContentValue("86394"),
                                                                3));
                // These three object-level rules have no primary property; they run in the full
                // BusinessRules.CheckRules call made at the end of each create and fetch, and look
                // up their own messages when they fail.
                BusinessRules.AddRule(new ValidateTelemarkerRule());
                BusinessRules.AddRule(new ValidateTaxExemptRule());
                BusinessRules.AddRule(new ValidateAvailableToRule());
                // Each special-character rule takes the property, a label text and, as its third
                // argument, the text under "96211", which every such rule in this method shares.
                BusinessRules.AddRule(new ValidateSpecialCharRule(NameProperty,
                                                                pc.GetPageContentValue("97424"),
                                                                pc.GetPageContentValue("96211")));
                // Indexes the captions list directly, so a captions list with fewer than three
                // entries throws here; entries 0, 1 and 2 label business addresses 1, 2 and 3.
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business1AddressProperty,
                                                                    captions[0].Value,
                                                                    pc.GetPageContentValue("96211")));

                // Uses the second captions entry as the label for the second business address.
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business2AddressProperty,
                                                                    captions[1].Value,
                                                                    pc.GetPageContentValue("96211")));

                // Uses the third captions entry as the label for the third business address.
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business3AddressProperty,
                                                                    captions[2].Value,
                                                                    pc.GetPageContentValue("96211")));

                // AlternateName gets its own label key "97667".
                BusinessRules.AddRule(new ValidateSpecialCharRule(AlternateNameProperty,
                                                                pc.GetPageContentValue("97667"),
                                                                pc.GetPageContentValue("96211")));
                // All three city rules share the label under "98195".
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business1CityProperty,
                                                                pc.GetPageContentValue("98195"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business2CityProperty,
                                                                pc.GetPageContentValue("98195"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business3CityProperty,
                                                                pc.GetPageContentValue("98195"),
                                                                pc.GetPageContentValue("96211")));
                // All three postal-code rules share the label under "98196".
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business1PostalProperty,
                                                                pc.GetPageContentValue("98196"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business2PostalProperty,
                                                                pc.GetPageContentValue("98196"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(Business3PostalProperty,
                                                                pc.GetPageContentValue("98196"),
                                                                pc.GetPageContentValue("96211")));
                // From here to TollFreePhone, each phone field has a distinct label key but the
                // same third argument.
                BusinessRules.AddRule(new ValidateSpecialCharRule(CustomerServicePhoneProperty,
                                                                pc.GetPageContentValue("70095"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(ExecutiveOfficePhoneProperty,
                                                                pc.GetPageContentValue("79162"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(FaxPhoneProperty,
                                                                pc.GetPageContentValue("98198"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(HRPhoneProperty,
                                                                pc.GetPageContentValue("60079"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(MainPhoneProperty,
                                                                pc.GetPageContentValue("98199"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(MarketingPhoneProperty,
                                                                pc.GetPageContentValue("70246"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(OtherPhoneProperty,
                                                                pc.GetPageContentValue("75114"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(SalesPhoneProperty,
                                                                pc.GetPageContentValue("76174"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(SecurityPhoneProperty,
                                                                pc.GetPageContentValue("60080"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(TechnicalSupportPhoneProperty,
                                                                pc.GetPageContentValue("70709"),
                                                                pc.GetPageContentValue("96211")));
                BusinessRules.AddRule(new ValidateSpecialCharRule(TollFreePhoneProperty,
                                                                pc.GetPageContentValue("98200"),
                                                                pc.GetPageContentValue("96211")));
                // Description closes the set of special-character rules; WebSite,
                // UserDefinedCustomerId and the tax and VAT fields get none here.
                BusinessRules.AddRule(new ValidateSpecialCharRule(DescriptionProperty,
                                                                pc.GetPageContentValue("98201"),
                                                                pc.GetPageContentValue("96211")));
            }
        }
        #endregion Business Rules Loading

        #region Constructor

        /// <summary>
        /// Creates a new instance of a CustomerEntity with IEditableObject support disabled.
        /// </summary>
        public CustomerEntity()
        {
            // This is an interface to a data store and should 
            // not be used as the basis for a editable object. 
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Builds an instance straight from a positioned reader row. Only the columns Fetch reads
        /// are loaded; unlike the DataPortal_Fetch methods, it does not read the parent result set,
        /// the child lists, call SetupPropertyTracking or check rules.
        /// </summary>
        internal CustomerEntity(CPSafeDataReader reader)
        {
            this.Fetch(reader);
        }

        #endregion Constructor

        #region Factory Methods

        /// <summary>
        /// Creates a new object.
        /// </summary>
        public static CustomerEntity NewCustomer()
        {
            // Generates a fresh Guid for the key, so each call yields a customer with a new id;
            // the data portal routes the SingleCriteria to the matching DataPortal_Create.
            return DataPortal.Create<CustomerEntity>(new SingleCriteria<CustomerEntity, System.Guid>(System.Guid.NewGuid()));
        }

        /// <summary>
        /// Creates a new object.
        /// </summary>
        public static CustomerEntity NewCustomer(System.Guid newCustomerId)
        {
            // Lets the caller choose the new customer's id, for example to link other records to
            // it before saving.
            return DataPortal.Create<CustomerEntity>(new SingleCriteria<CustomerEntity, System.Guid>(newCustomerId));
        }

        /// <summary>
        /// Creates a new object.
        /// </summary>
        public static CustomerEntity NewCustomerFromLeadProspect(System.Guid newCustomerId, string salesStatus, string telematketerId, string salesrepId)
        {
            // The three strings travel in the criteria unparsed; DataPortal_Create converts the
            // telemarketer and sales-rep strings to Guids only when they are not blank, and a
            // non-GUID value then throws a FormatException.
            return DataPortal.Create<CustomerEntity>(new CriteriaNewCustomerFromLead(newCustomerId, salesStatus, telematketerId, salesrepId));
        }

        /// <summary>
        /// Loads an object from a database.
        /// </summary>
        public static CustomerEntity GetCustomer(System.Guid id)
        {
            // A one-argument call binds to this overload rather than the one with an optional
            // parameter, so it reaches the DataPortal_Fetch that sends no @BypassAccessCheck
            // parameter.
            return DataPortal.Fetch<CustomerEntity>(new SingleCriteria<CustomerEntity, System.Guid>(id));
        }

        /// <summary>
        /// Loads an object from a database.
        /// You can use this method with bypassAccessCheck = true to load a customer
        /// without checking the user's access at the database level.
        /// </summary>
        public static CustomerEntity GetCustomer(Guid id, bool bypassAccessCheck = false)
        {            
            // Only an explicit two-argument call reaches this overload; it sends
            // @BypassAccessCheck with the given value through CriteriaGetCustomer.
            return DataPortal.Fetch<CustomerEntity>(new CriteriaGetCustomer(id, bypassAccessCheck));
        }


        /// <summary>
        /// Deletes an object from the database based on the passed in criteria (could be primary key, an object or a composite criteria).
        /// </summary>
        public static void DeleteCustomer(System.Guid id)
        {
            // Routes to DataPortal_Delete, which throws RecordNotDeletedWarning if the database
            // reports that nothing was deleted.
            DataPortal.Delete<CustomerEntity>(new SingleCriteria<CustomerEntity, System.Guid>(id));
        }

        #endregion Factory Methods

        #region Data Access

        #region Common Methods

        /// <summary>
        /// Initializes those properties needed by most reference type objects including the KeyName (if one exists) -
        ///  with their default values.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            //Call the base method to initialize KeyName or other common properties
            InitializeIdentityFields();
            // New customers default to being available to all and allowing engagements; fetch
            // overwrites both after this runs.
            LoadProperty(AvailableToAllProperty, true);
            LoadProperty(AllowEngagementProperty, true);
        }

        /// <summary>
        /// Initialize all collections.
        /// </summary>
        protected void InitializeLists()
        {
            // Gives new customers empty child lists so the rules and the history logic can use
            // them without null checks; the fetch replaces them with loaded lists.
            LoadProperty(CustomerSalesStatusHistoriesProperty, CustomerSalesStatusHistoryEntityList.NewList());
            LoadProperty(CustomerBillingOfficesProperty, CustomerBillingOfficeEntityList.NewList());
            LoadProperty(CustomerAvailableToEntitiesProperty, CustomerAvailableToEntityList.NewList());
            LoadProperty(CustomerVendorProperty, CustomerVendorEntityList.NewList());
        }

        #endregion Common Methods

        #region Create

        /// <summary>
        /// RunLocal makes the data portal run this create in the calling process rather than on a
        /// remote server; the SingleCriteria create below has no such attribute.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(CriteriaNewCustomerFromLead criteria)
        {
            // Defaults are loaded first so that the criteria values loaded next override them.
            InitializeReferenceTypeProperties();
            InitializeLists();

            LoadProperty(CustomerIdProperty, criteria.NewCustomerId);
            // The sales status comes from the lead as a bare code; the snapshot taken by
            // SetupPropertyTracking below records this same code, so saving without changing it
            // adds no status history.
            LoadProperty(SalesStatusProperty, new IdentityField<string>(criteria.SalesStatus));
            // A blank or whitespace-only string leaves the sales rep unset; a null string throws
            // on Trim, and a non-GUID string throws in the Guid constructor.
            if (criteria.SalesRepId.Trim().Length > 0)
            {
                LoadProperty(SalesRepIdProperty, new IdentityField<Guid?>(new Guid(criteria.SalesRepId)));
            }
            // Same handling as the sales rep: blank means unset. With sales status "P", leaving it
            // unset makes ValidateTelemarkerRule report an error.
            if (criteria.TelemarketerId.Trim().Length > 0)
            {
                LoadProperty(TelemarketerIdProperty, new IdentityField<Guid?>(new Guid(criteria.TelemarketerId)));
            }
            
            // The snapshot must be taken after the sales status is loaded, or insert would treat
            // the lead's starting status as a change.
            SetupPropertyTracking();
            // Runs every rule so that the new object's broken rules, such as a missing
            // telemarketer, are known before it is shown or saved.
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Used by both NewCustomer overloads; apart from the missing lead fields it follows the
        /// same steps as the lead create.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<CustomerEntity, System.Guid> criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();
            // The id from the criteria, generated or caller-supplied, becomes the key used by
            // insert.
            LoadProperty(CustomerIdProperty, criteria.Value);

            SetupPropertyTracking();
            // With AvailableToAll defaulting to true, ValidateAvailableToRule does not fail for a
            // fresh object even though its available-to list is empty.
            BusinessRules.CheckRules();

        }

        #endregion Create

        #region Fetch

        /// <summary>
        /// Reads one stored-procedure call that returns six result sets in a fixed order: the
        /// customer row, parent details, sales-status history, billing offices, available-to
        /// entities and vendors. Each NextResult below must stay in this order.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<CustomerEntity, System.Guid> criteria)
        {
            // Defaults are set before the row is read; Fetch then overwrites AvailableToAll and
            // AllowEngagement from the row.
            InitializeReferenceTypeProperties();

            // CPUtilities builds the Enterprise Library Database and the stored-procedure command.
            Database DB = CPUtilities.CreateDatabase();
            //The name of the stored proc should be that of the Object and have _GetPK appended to it
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "daCustomerEdit_GetPK"))
            {
                // The procedure also receives the logged-in user and language, so rows it returns
                // can depend on who is asking.
                DB.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.Value);
                // The LoggedInUser entry in the global context must hold a GUID string; otherwise
                // the Guid constructor throws before the query runs.
                DB.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                DB.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

                //Load the base properties
                using (var dr = new CPSafeDataReader(DB.ExecuteReader(cmd)))
                {
                    // An empty first result means the procedure returned no customer row for this
                    // id and user, and the fetch stops with RecordNotFoundException.
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }

                    // Advances to the parent-customer result set, which holds at most one row that
                    // is used.
                    dr.NextResult();
                    // A row here means the customer has a parent; its id, display names and access
                    // values are loaded from it.
                    if (dr.Read())
                    {
                        LoadProperty(ParentCustomerIdProperty,
                            dr.GetNullableIdentityField("ParentCustomerId", "ParentCustomerName", "ParentCustomerAltName"));
                        LoadProperty(ParentAvailableToAllProperty, dr.GetNullableBoolean("ParentAvailableToAll"));
                        LoadProperty(ParentAvailableToProperty, dr.GetNullableInt32("ParentAvailableTo"));
                        // The access column is read as an integer and turned into a boolean, so 0
                        // gives false and any other value gives true.
                        LoadProperty(ParentCustAccessProperty, dr.GetInt32("ParentCustAccess") != 0);
                    }
                    else
                    {
                        // Without a parent row the fields get fixed defaults: a null parent id,
                        // available to all true, available-to 0 and no access.
                        LoadProperty(ParentCustomerIdProperty, new IdentityField<System.Nullable<System.Guid>>(null, true));
                        LoadProperty(ParentAvailableToAllProperty, true);
                        LoadProperty(ParentAvailableToProperty, 0);
                        LoadProperty(ParentCustAccessProperty, false);
                    }

                    // The third result set is handed to the history list, which reads its rows
                    // from the current position.
                    dr.NextResult();
                    LoadProperty(CustomerSalesStatusHistoriesProperty, CustomerSalesStatusHistoryEntityList.GetCustomerSalesStatusHistoryEntityList(dr));

                    // The fourth result set holds the billing offices.
                    dr.NextResult();
                    LoadProperty(CustomerBillingOfficesProperty, CustomerBillingOfficeEntityList.GetCustomerBillingOfficeEntityList(dr));

                    dr.NextResult();
                    // The fifth result set needs CustomerId, which Fetch(dr) loaded from the first
                    // row, so reading that row must come first.
                    LoadProperty(CustomerAvailableToEntitiesProperty,
                        CustomerAvailableToEntityList.GetCustomerAvailableToEntityList(dr, CustomerId));

                    dr.NextResult();
                    // The sixth and last result set holds the vendors.
                    LoadProperty(CustomerVendorProperty, CustomerVendorEntityList.GetCustomerVendorEntityList(dr));
                }
            }
            // The snapshot records the sales status as loaded, so a later change is detected on
            // update.
            SetupPropertyTracking();
            // Runs all rules on the loaded data, so a record already stored in a state the rules
            // reject comes back with broken rules.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Same six-result-set read as the SingleCriteria fetch, with one extra parameter that
        /// passes the caller's bypass flag to the procedure.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCustomer criteria)
        {
            InitializeReferenceTypeProperties();

            Database DB = CPUtilities.CreateDatabase();
            //The name of the stored proc should be that of the Object and have _GetPK appended to it
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "daCustomerEdit_GetPK"))
            {
                DB.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                DB.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                DB.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // The only difference from the other fetch: the procedure receives
                // @BypassAccessCheck, which GetCustomer documents as skipping the user's access
                // check.
                DB.AddInParameter(cmd, "@BypassAccessCheck", DbType.Boolean, criteria.BypassAccessCheck);

                //Load the base properties
                using (var dr = new CPSafeDataReader(DB.ExecuteReader(cmd)))
                {
                    // As in the other fetch, no first row means RecordNotFoundException.
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }

                    dr.NextResult();
                    // Parent handling is identical to the other fetch, including the defaults when
                    // no row is returned.
                    if (dr.Read())
                    {
                        LoadProperty(ParentCustomerIdProperty,
                            dr.GetNullableIdentityField("ParentCustomerId", "ParentCustomerName", "ParentCustomerAltName"));
                        LoadProperty(ParentAvailableToAllProperty, dr.GetNullableBoolean("ParentAvailableToAll"));
                        LoadProperty(ParentAvailableToProperty, dr.GetNullableInt32("ParentAvailableTo"));
                        LoadProperty(ParentCustAccessProperty, dr.GetInt32("ParentCustAccess") != 0);
                    }
                    else
                    {
                        LoadProperty(ParentCustomerIdProperty, new IdentityField<System.Nullable<System.Guid>>(null, true));
                        LoadProperty(ParentAvailableToAllProperty, true);
                        LoadProperty(ParentAvailableToProperty, 0);
                        LoadProperty(ParentCustAccessProperty, false);
                    }

                    dr.NextResult();
                    LoadProperty(CustomerSalesStatusHistoriesProperty, CustomerSalesStatusHistoryEntityList.GetCustomerSalesStatusHistoryEntityList(dr));

                    dr.NextResult();
                    LoadProperty(CustomerBillingOfficesProperty, CustomerBillingOfficeEntityList.GetCustomerBillingOfficeEntityList(dr));

                    dr.NextResult();
                    LoadProperty(CustomerAvailableToEntitiesProperty,
                        CustomerAvailableToEntityList.GetCustomerAvailableToEntityList(dr, CustomerId));

                    dr.NextResult();
                    LoadProperty(CustomerVendorProperty, CustomerVendorEntityList.GetCustomerVendorEntityList(dr));
                }
            }
            // The snapshot and rule check end this path as they end every create and fetch path.
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies one row's columns into the managed properties with LoadProperty, which sets
        /// values without marking the object dirty or running rules. Every column named here must
        /// be present in the row, or the reader call for it fails.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(Business1AddressProperty, reader.GetString("Business1Address"));
            LoadProperty(Business1CityProperty, reader.GetString("Business1City"));
            // Identity fields are built from an id column plus one or two display columns, such as
            // a name and an abbreviation.
            LoadProperty(Business1ProvinceProperty, reader.GetIdentityField("Business1Province", "Province1Name", "Province1Abbr"));
            // Country and sales-status fields are string codes read with GetCodeField from a code
            // column and a name column.
            LoadProperty(Business1CountryProperty, reader.GetCodeField("Business1Country", "Country1Name"));
            LoadProperty(Business1PostalProperty, reader.GetString("Business1Postal"));
            LoadProperty(Business2AddressProperty, reader.GetString("Business2Address"));
            LoadProperty(Business2CityProperty, reader.GetString("Business2City"));
            LoadProperty(Business2ProvinceProperty, reader.GetIdentityField("Business2Province", "Province2Name", "Province2Abbr"));
            LoadProperty(Business2CountryProperty, reader.GetCodeField("Business2Country", "Country2Name"));
            LoadProperty(Business2PostalProperty, reader.GetString("Business2Postal"));
            LoadProperty(Business3AddressProperty, reader.GetString("Business3Address"));
            LoadProperty(Business3CityProperty, reader.GetString("Business3City"));
            LoadProperty(Business3ProvinceProperty, reader.GetIdentityField("Business3Province", "Province3Name", "Province3Abbr"));
            LoadProperty(Business3CountryProperty, reader.GetCodeField("Business3Country", "Country3Name"));
            LoadProperty(Business3PostalProperty, reader.GetString("Business3Postal"));
            LoadProperty(CustomerServicePhoneProperty, reader.GetString("CustomerServicePhone"));
            LoadProperty(ExecutiveOfficePhoneProperty, reader.GetString("ExecutiveOfficePhone"));
            LoadProperty(FaxPhoneProperty, reader.GetString("FaxPhone"));
            LoadProperty(HRPhoneProperty, reader.GetString("HRPhone"));
            LoadProperty(MainPhoneProperty, reader.GetString("MainPhone"));
            LoadProperty(MarketingPhoneProperty, reader.GetString("MarketingPhone"));
            LoadProperty(OtherPhoneProperty, reader.GetString("OtherPhone"));
            LoadProperty(SalesPhoneProperty, reader.GetString("SalesPhone"));
            LoadProperty(SecurityPhoneProperty, reader.GetString("SecurityPhone"));
            LoadProperty(TechnicalSupportPhoneProperty, reader.GetString("TechnicalSupportPhone"));
            LoadProperty(TollFreePhoneProperty, reader.GetString("TollFreePhone"));
            LoadProperty(WebSiteProperty, reader.GetString("WebSite"));
            // Nullable lookups use GetNullableIdentityField so a null id in the row is kept as a
            // null Id rather than failing.
            LoadProperty(IndustryTypeProperty, reader.GetNullableIdentityField("IndustryType", "IndustryTypeDesc"));
            LoadProperty(AccountManagerIdProperty, reader.GetNullableIdentityField("AccountManagerId", "AccountManagerName", "AccountManagerAltName"));
            LoadProperty(SalesRepIdProperty, reader.GetNullableIdentityField("SalesRepId", "SalesRepName", "SalesRepAltName"));
            LoadProperty(AccountTypeProperty, reader.GetNullableIdentityField("AccountType", "AccountTypeDesc"));
            LoadProperty(CustomerStatusProperty, reader.GetNullableIdentityField("CustomerStatus", "CustomerStatusDesc"));
            LoadProperty(SalesRegionProperty, reader.GetNullableIdentityField("SalesRegion", "SalesRegionDesc"));
            LoadProperty(AllowEngagementProperty, reader.GetBoolean("AllowEngagement"));
            LoadProperty(AvailableToAllProperty, reader.GetBoolean("AvailableToAll"));
            LoadProperty(UserDefinedCustomerIdProperty, reader.GetString("UserDefinedCustomerId"));
            LoadProperty(CampaignIdProperty, reader.GetNullableIdentityField("CampaignId", "CampaignName"));
            LoadProperty(TelemarketerIdProperty, reader.GetNullableIdentityField("TelemarketerId", "TelemarketerName", "TelemarketerAltName"));
            LoadProperty(QualifiedProperty, reader.GetBoolean("Qualified"));
            // The status code read here is what SetupPropertyTracking later snapshots.
            LoadProperty(SalesStatusProperty, reader.GetCodeField("SalesStatus", "SalesStatusDesc"));
            // Dates are read as SmartDate values.
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // CreatedBy is non-nullable while UpdatedBy two lines down is nullable, matching their
            // property types.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(ReferenceProperty, reader.GetBoolean("Reference"));
            LoadProperty(EmployeesProperty, reader.GetNullableIdentityField("Employees", "EmployeesDesc"));
            LoadProperty(AnnualRevenueProperty, reader.GetNullableIdentityField("AnnualRevenue", "AnnualRevenueDesc"));
            LoadProperty(Business1AddressLine2Property, reader.GetString("Business1AddressLine2"));
            LoadProperty(Business1AddressLine3Property, reader.GetString("Business1AddressLine3"));
            LoadProperty(Business2AddressLine2Property, reader.GetString("Business2AddressLine2"));
            LoadProperty(Business2AddressLine3Property, reader.GetString("Business2AddressLine3"));
            LoadProperty(Business3AddressLine2Property, reader.GetString("Business3AddressLine2"));
            LoadProperty(Business3AddressLine3Property, reader.GetString("Business3AddressLine3"));
            LoadProperty(SanSurveyCustomerProperty, reader.GetBoolean("SANSurveyCustomer"));
            LoadProperty(AllowReportCardProperty, reader.GetBoolean("AllowReportCard"));
            LoadProperty(ChildCountProperty, reader.GetDecimal("ChildCount"));
            LoadProperty(AlternateNameProperty, reader.GetString("AlternateName"));
            LoadProperty(FullNameProperty, reader.GetString("FullName"));
            // Lcid is read as a 16-bit integer and sent back as Int16 under the @LCID name.
            LoadProperty(LcidProperty, reader.GetInt16("Lcid"));
            LoadProperty(TaxExemptProperty, reader.GetBoolean("TaxExempt"));
            LoadProperty(TaxExemptIdProperty, reader.GetString("TaxExemptID"));
            // Work-location ids are read as non-nullable identity fields with a single name column
            // each.
            LoadProperty(Business1WorkLocationGroupIdProperty, reader.GetIdentityField("Business1WorkLocationGroupId", "Business1WorkLocationGroupName"));
            LoadProperty(Business1WorkLocationIdProperty, reader.GetIdentityField("Business1WorkLocationId", "Business1WorkLocationName"));
            LoadProperty(Business2WorkLocationGroupIdProperty, reader.GetIdentityField("Business2WorkLocationGroupId", "Business2WorkLocationGroupName"));
            LoadProperty(Business2WorkLocationIdProperty, reader.GetIdentityField("Business2WorkLocationId", "Business2WorkLocationName"));
            LoadProperty(Business3WorkLocationGroupIdProperty, reader.GetIdentityField("Business3WorkLocationGroupId", "Business3WorkLocationGroupName"));
            LoadProperty(Business3WorkLocationIdProperty, reader.GetIdentityField("Business3WorkLocationId", "Business3WorkLocationName"));
            LoadProperty(UserMetaTagsProperty, reader.GetString("UserMetaTags"));
            LoadProperty(SystemMetaTagsProperty, reader.GetString("SystemMetaTags"));
            LoadProperty(StaffingVendorProperty, reader.GetBoolean("StaffingVendor"));
            // VATRegNumber is the last column read from the main row.
            LoadProperty(VatRegNumberProperty, reader.GetString("VATRegNumber"));
        }

        #endregion Fetch

        #region Insert

        /// <summary>
        /// Inserts a new <see cref="CPBusinessBase{CustomerEntity}"/> object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Both CreatedBy and UpdatedBy are set to the logged-in user before the parameters are
            // read, so a new row has the same creator and updater.
            LoadProperty(CreatedByProperty, new IdentityField<System.Guid>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<System.Guid?>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


            // The insert, the history additions and the child saves share one connection and one
            // transaction so that they succeed or fail together.
            Database DB = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)DB.CreateConnection())
            {
                cn.Open();
                // The transaction is begun right after opening; the catch block below rolls it
                // back.
                var trans = cn.BeginTransaction();
                try
                {
                    //We wrap in a using statement to ensure the cmd object is closed
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "daCustomer_Insert"))
                    {
                        // The command is attached explicitly to the open connection and the
                        // transaction, because SqlClient refuses to run a command on a connection
                        // with a pending local transaction unless the command carries that
                        // transaction.
                        cmd.Connection = cn;
                        cmd.Transaction = trans;

                        // Plain properties are sent as read with ReadProperty; identity fields
                        // send only their Id, as on the next lines.
                        DB.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                        DB.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
                        DB.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        DB.AddInParameter(cmd, "@Business1Address", DbType.String, ReadProperty(Business1AddressProperty));
                        DB.AddInParameter(cmd, "@Business1City", DbType.String, ReadProperty(Business1CityProperty));
                        // Province ids go out as Guid parameters and country codes as strings.
                        DB.AddInParameter(cmd, "@Business1Province", DbType.Guid, ReadProperty(Business1ProvinceProperty).Id);
                        DB.AddInParameter(cmd, "@Business1Country", DbType.String, ReadProperty(Business1CountryProperty).Id);
                        DB.AddInParameter(cmd, "@Business1Postal", DbType.String, ReadProperty(Business1PostalProperty));

                        DB.AddInParameter(cmd, "@Business2Address", DbType.String, ReadProperty(Business2AddressProperty));
                        DB.AddInParameter(cmd, "@Business2City", DbType.String, ReadProperty(Business2CityProperty));
                        DB.AddInParameter(cmd, "@Business2Province", DbType.Guid, ReadProperty(Business2ProvinceProperty).Id);
                        DB.AddInParameter(cmd, "@Business2Country", DbType.String, ReadProperty(Business2CountryProperty).Id);
                        DB.AddInParameter(cmd, "@Business2Postal", DbType.String, ReadProperty(Business2PostalProperty));

                        DB.AddInParameter(cmd, "@Business3Address", DbType.String, ReadProperty(Business3AddressProperty));
                        DB.AddInParameter(cmd, "@Business3City", DbType.String, ReadProperty(Business3CityProperty));
                        DB.AddInParameter(cmd, "@Business3Province", DbType.Guid, ReadProperty(Business3ProvinceProperty).Id);
                        DB.AddInParameter(cmd, "@Business3Country", DbType.String, ReadProperty(Business3CountryProperty).Id);
                        DB.AddInParameter(cmd, "@Business3Postal", DbType.String, ReadProperty(Business3PostalProperty));

                        DB.AddInParameter(cmd, "@CustomerServicePhone", DbType.String, ReadProperty(CustomerServicePhoneProperty));
                        DB.AddInParameter(cmd, "@ExecutiveOfficePhone", DbType.String, ReadProperty(ExecutiveOfficePhoneProperty));
                        DB.AddInParameter(cmd, "@FaxPhone", DbType.String, ReadProperty(FaxPhoneProperty));
                        DB.AddInParameter(cmd, "@HRPhone", DbType.String, ReadProperty(HRPhoneProperty));
                        DB.AddInParameter(cmd, "@MainPhone", DbType.String, ReadProperty(MainPhoneProperty));
                        DB.AddInParameter(cmd, "@MarketingPhone", DbType.String, ReadProperty(MarketingPhoneProperty));
                        DB.AddInParameter(cmd, "@OtherPhone", DbType.String, ReadProperty(OtherPhoneProperty));
                        DB.AddInParameter(cmd, "@SalesPhone", DbType.String, ReadProperty(SalesPhoneProperty));
                        DB.AddInParameter(cmd, "@SecurityPhone", DbType.String, ReadProperty(SecurityPhoneProperty));
                        DB.AddInParameter(cmd, "@TechnicalSupportPhone", DbType.String, ReadProperty(TechnicalSupportPhoneProperty));
                        DB.AddInParameter(cmd, "@TollFreePhone", DbType.String, ReadProperty(TollFreePhoneProperty));
                        DB.AddInParameter(cmd, "@WebSite", DbType.String, ReadProperty(WebSiteProperty));

                        // Lookup fields send their Id; the display names loaded with them are not
                        // written.
                        DB.AddInParameter(cmd, "@IndustryType", DbType.Guid, ReadProperty(IndustryTypeProperty).Id);
                        DB.AddInParameter(cmd, "@AccountManagerId", DbType.Guid, ReadProperty(AccountManagerIdProperty).Id);
                        DB.AddInParameter(cmd, "@SalesRepId", DbType.Guid, ReadProperty(SalesRepIdProperty).Id);
                        DB.AddInParameter(cmd, "@AccountType", DbType.Guid, ReadProperty(AccountTypeProperty).Id);
                        DB.AddInParameter(cmd, "@CustomerStatus", DbType.Guid, ReadProperty(CustomerStatusProperty).Id);
                        DB.AddInParameter(cmd, "@SalesRegion", DbType.Guid, ReadProperty(SalesRegionProperty).Id);
                        DB.AddInParameter(cmd, "@AllowEngagement", DbType.Boolean, ReadProperty(AllowEngagementProperty));
                        DB.AddInParameter(cmd, "@AvailableToAll", DbType.Boolean, ReadProperty(AvailableToAllProperty));
                        DB.AddInParameter(cmd, "@UserDefinedCustomerId", DbType.String, ReadProperty(UserDefinedCustomerIdProperty));

                        DB.AddInParameter(cmd, "@CampaignId", DbType.Guid, ReadProperty(CampaignIdProperty).Id);
                        DB.AddInParameter(cmd, "@TelemarketerId", DbType.Guid, ReadProperty(TelemarketerIdProperty).Id);
                        DB.AddInParameter(cmd, "@Qualified", DbType.Boolean, ReadProperty(QualifiedProperty));
                        // The sales-status code goes out as a string, the same value the status
                        // history compares.
                        DB.AddInParameter(cmd, "@SalesStatus", DbType.String, ReadProperty(SalesStatusProperty).Id);

                        // CreatedBy and UpdatedBy were loaded from the logged-in user at the start
                        // of this method.
                        DB.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                        DB.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);

                        DB.AddInParameter(cmd, "@Reference", DbType.Boolean, ReadProperty(ReferenceProperty));
                        DB.AddInParameter(cmd, "@Employees", DbType.Guid, ReadProperty(EmployeesProperty).Id);
                        DB.AddInParameter(cmd, "@AnnualRevenue", DbType.Guid, ReadProperty(AnnualRevenueProperty).Id);

                        DB.AddInParameter(cmd, "@Business1AddressLine2", DbType.String, ReadProperty(Business1AddressLine2Property));

                        DB.AddInParameter(cmd, "@Business1AddressLine3", DbType.String, ReadProperty(Business1AddressLine3Property));

                        DB.AddInParameter(cmd, "@Business2AddressLine2", DbType.String, ReadProperty(Business2AddressLine2Property));

                        DB.AddInParameter(cmd, "@Business2AddressLine3", DbType.String, ReadProperty(Business2AddressLine3Property));

                        DB.AddInParameter(cmd, "@Business3AddressLine2", DbType.String, ReadProperty(Business3AddressLine2Property));

                        DB.AddInParameter(cmd, "@Business3AddressLine3", DbType.String, ReadProperty(Business3AddressLine3Property));

                        DB.AddInParameter(cmd, "@SANSurveyCustomer", DbType.Boolean, ReadProperty(SanSurveyCustomerProperty));

                        DB.AddInParameter(cmd, "@AllowReportCard", DbType.Boolean, ReadProperty(AllowReportCardProperty));
                        // The parent id comes from the second fetch result set or from the null
                        // default set when there is no parent.
                        DB.AddInParameter(cmd, "@ParentCustomerId", DbType.Guid, ReadProperty(ParentCustomerIdProperty).Id);
                        DB.AddInParameter(cmd, "@ChildCount", DbType.Decimal, ReadProperty(ChildCountProperty));
                        DB.AddInParameter(cmd, "@AlternateName", DbType.String, ReadProperty(AlternateNameProperty));

                        // The parameter is named @LCID while the property is Lcid.
                        DB.AddInParameter(cmd, "@LCID", DbType.Int16, ReadProperty(LcidProperty));

                        DB.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, ReadProperty(TaxExemptProperty));
                        DB.AddInParameter(cmd, "@TaxExemptID", DbType.String, ReadProperty(TaxExemptIdProperty));
                        DB.AddInParameter(cmd, "@Business1WorkLocationGroupId", DbType.Guid, ReadProperty(Business1WorkLocationGroupIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business1WorkLocationId", DbType.Guid, ReadProperty(Business1WorkLocationIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business2WorkLocationGroupId", DbType.Guid, ReadProperty(Business2WorkLocationGroupIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business2WorkLocationId", DbType.Guid, ReadProperty(Business2WorkLocationIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business3WorkLocationGroupId", DbType.Guid, ReadProperty(Business3WorkLocationGroupIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business3WorkLocationId", DbType.Guid, ReadProperty(Business3WorkLocationIdProperty).Id);
                        DB.AddInParameter(cmd, "@UserMetaTags", DbType.String, ReadProperty(UserMetaTagsProperty));
                        DB.AddInParameter(cmd, "@SystemMetaTags", DbType.String, ReadProperty(SystemMetaTagsProperty));
                        DB.AddInParameter(cmd, "@StaffingVendor", DbType.Boolean, ReadProperty(StaffingVendorProperty));
                        DB.AddInParameter(cmd, "@VATRegNumber", DbType.String, ReadProperty(VatRegNumberProperty));

                        // The single insert runs inside the transaction; the child writes follow
                        // after it.
                        cmd.ExecuteNonQuery();

                    }
                    // Compares the snapshot taken at create or fetch with the current code. For
                    // example, a snapshot of "" and a current code "P" differ, so one history item
                    // with "P" is added; equal codes add nothing.
                    if (!((IdentityField<string>)OriginalValues[CustomerEntity.SalesStatusProperty.Name].Value).Id.Equals(this.SalesStatus.Id))
                    {
                        // The status is set on the item returned by
                        // NewCustomerSalesStatusHistoryItem; this happens before UpdateChildren so
                        // that the history list can be saved in the same transaction.
                        this.CustomerSalesStatusHistories.NewCustomerSalesStatusHistoryItem().SalesStatus = new IdentityField<String>(this.SalesStatus.Id);
                    }
                    // Adds a trace entry to Histories, loading that list first if it has not been
                    // read yet.
                    CreateTraceHistoryRecordForInsert();
                    // Saves the loaded child objects, passing the open transaction to their child
                    // update methods; lazy collections that were never read are not loaded here.
                    FieldManager.UpdateChildren(trans);

                    // Commits only after the row, the history items and the children have all been
                    // written.
                    trans.Commit();
                }

                catch (Exception)
                {
                    // Any failure rolls back everything done in the transaction, and the bare
                    // throw rethrows the original exception with its stack trace.
                    trans.Rollback();
                    throw;
                }

                // Dispose at the end of the using block also closes the connection.
                cn.Close();
            }
        }
        #endregion Insert

        #region Update

        /// <summary>
        /// Updates in the database all changes made to the <see cref="CPBusinessBase{CustomerEntity}"/> object.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Only UpdatedBy is refreshed; CreatedBy and the CreatedOn column are not part of this
            // update.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Database DB = CPUtilities.CreateDatabase();
            // Builds a parameterized UPDATE for every writable column. The parameter names here
            // must match the AddInParameter calls below exactly.
            var sb = new StringBuilder();
            sb.Append("UPDATE [Customer] SET ");
            sb.Append("Name = @Name, ");
            sb.Append("Description = @Description, ");
            sb.Append("Business1Address = @Business1Address, ");
            sb.Append("Business1City = @Business1City, ");
            sb.Append("Business1Province = @Business1Province, ");
            sb.Append("Business1Country = @Business1Country, ");
            sb.Append("Business1Postal = @Business1Postal, ");
            sb.Append("Business2Address = @Business2Address, ");
            sb.Append("Business2City = @Business2City, ");
            sb.Append("Business2Province = @Business2Province, ");
            sb.Append("Business2Country = @Business2Country, ");
            sb.Append("Business2Postal = @Business2Postal, ");
            sb.Append("Business3Address = @Business3Address, ");
            sb.Append("Business3City = @Business3City, ");
            sb.Append("Business3Province = @Business3Province, ");
            sb.Append("Business3Country = @Business3Country, ");
            sb.Append("Business3Postal = @Business3Postal, ");
            sb.Append("CustomerServicePhone = @CustomerServicePhone, ");
            sb.Append("ExecutiveOfficePhone = @ExecutiveOfficePhone, ");
            sb.Append("FaxPhone = @FaxPhone, ");
            sb.Append("HRPhone = @HRPhone, ");
            sb.Append("MainPhone = @MainPhone, ");
            sb.Append("MarketingPhone = @MarketingPhone, ");
            sb.Append("OtherPhone = @OtherPhone, ");
            sb.Append("SalesPhone = @SalesPhone, ");
            sb.Append("SecurityPhone = @SecurityPhone, ");
            sb.Append("TechnicalSupportPhone = @TechnicalSupportPhone, ");
            sb.Append("TollFreePhone = @TollFreePhone, ");
            sb.Append("WebSite = @WebSite, ");
            sb.Append("IndustryType = @IndustryType, ");
            sb.Append("AccountManagerId = @AccountManagerId, ");
            sb.Append("SalesRepId = @SalesRepId, ");
            sb.Append("AccountType = @AccountType, ");
            sb.Append("CustomerStatus = @CustomerStatus, ");
            sb.Append("SalesRegion = @SalesRegion, ");
            sb.Append("AllowEngagement = @AllowEngagement, ");
            sb.Append("AvailableToAll = @AvailableToAll, ");
            sb.Append("UserDefinedCustomerId = @UserDefinedCustomerId, ");
            sb.Append("CampaignId = @CampaignId, ");
            sb.Append("TelemarketerId = @TelemarketerId, ");
            sb.Append("Qualified = @Qualified, ");
            sb.Append("SalesStatus = @SalesStatus, ");
            // UpdatedOn comes from the database's clock through getDate(), not from the property.
            sb.Append("UpdatedOn = getDate(), ");
            sb.Append("UpdatedBy = @UpdatedBy, ");
            sb.Append("Reference = @Reference, ");
            sb.Append("Employees = @Employees, ");
            sb.Append("AnnualRevenue = @AnnualRevenue, ");
            sb.Append("Business1AddressLine2 = @Business1AddressLine2, ");
            sb.Append("Business1AddressLine3 = @Business1AddressLine3, ");
            sb.Append("Business2AddressLine2 = @Business2AddressLine2, ");
            sb.Append("Business2AddressLine3 = @Business2AddressLine3, ");
            sb.Append("Business3AddressLine2 = @Business3AddressLine2, ");
            sb.Append("Business3AddressLine3 = @Business3AddressLine3, ");
            sb.Append("SANSurveyCustomer = @SANSurveyCustomer, ");
            sb.Append("AllowReportCard = @AllowReportCard, ");
            // ParentCustomerId is written here even though it was read from a separate result set.
            sb.Append("ParentCustomerId = @ParentCustomerId, ");
            sb.Append("ChildCount = @ChildCount, ");
            sb.Append("AlternateName = @AlternateName, ");
            sb.Append("LCID = @LCID, ");
            sb.Append("TaxExempt = @TaxExempt, ");
            sb.Append("TaxExemptID = @TaxExemptID, ");
            sb.Append("Business1WorkLocationGroupId = @Business1WorkLocationGroupId, ");
            sb.Append("Business1WorkLocationId = @Business1WorkLocationId, ");
            sb.Append("Business2WorkLocationGroupId = @Business2WorkLocationGroupId, ");
            sb.Append("Business2WorkLocationId = @Business2WorkLocationId, ");
            sb.Append("Business3WorkLocationGroupId = @Business3WorkLocationGroupId, ");
            sb.Append("Business3WorkLocationId = @Business3WorkLocationId, ");
            sb.Append("UserMetaTags = @UserMetaTags, ");
            sb.Append("SystemMetaTags = @SystemMetaTags, ");
            sb.Append("StaffingVendor = @StaffingVendor, ");
            // The last SET item has no trailing comma, so any column added after it needs a comma
            // added here.
            sb.Append("VATRegNumber = @VATRegNumber ");
            // The statement touches only the row whose CustomerId matches this object's id.
            sb.Append("WHERE  CustomerId = @CustomerId ");

            using (SqlConnection cn = (SqlConnection)DB.CreateConnection())
            {

                cn.Open();
                var trans = cn.BeginTransaction();
                try
                {
                    //We wrap in a using statement to ensure the cmd object is closed
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(DB, sb.ToString()))
                    {
                        // As with insert, the command must carry both the connection and the
                        // transaction.
                        cmd.Connection = cn;
                        cmd.Transaction = trans;
                        DB.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
                        DB.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        DB.AddInParameter(cmd, "@Business1Address", DbType.String, ReadProperty(Business1AddressProperty));
                        DB.AddInParameter(cmd, "@Business1City", DbType.String, ReadProperty(Business1CityProperty));
                        DB.AddInParameter(cmd, "@Business1Province", DbType.Guid, ReadProperty(Business1ProvinceProperty).Id);
                        DB.AddInParameter(cmd, "@Business1Country", DbType.String, ReadProperty(Business1CountryProperty).Id);
                        DB.AddInParameter(cmd, "@Business1Postal", DbType.String, ReadProperty(Business1PostalProperty));

                        DB.AddInParameter(cmd, "@Business2Address", DbType.String, ReadProperty(Business2AddressProperty));
                        DB.AddInParameter(cmd, "@Business2City", DbType.String, ReadProperty(Business2CityProperty));
                        DB.AddInParameter(cmd, "@Business2Province", DbType.Guid, ReadProperty(Business2ProvinceProperty).Id);
                        DB.AddInParameter(cmd, "@Business2Country", DbType.String, ReadProperty(Business2CountryProperty).Id);
                        DB.AddInParameter(cmd, "@Business2Postal", DbType.String, ReadProperty(Business2PostalProperty));

                        DB.AddInParameter(cmd, "@Business3Address", DbType.String, ReadProperty(Business3AddressProperty));
                        DB.AddInParameter(cmd, "@Business3City", DbType.String, ReadProperty(Business3CityProperty));
                        DB.AddInParameter(cmd, "@Business3Province", DbType.Guid, ReadProperty(Business3ProvinceProperty).Id);
                        DB.AddInParameter(cmd, "@Business3Country", DbType.String, ReadProperty(Business3CountryProperty).Id);
                        DB.AddInParameter(cmd, "@Business3Postal", DbType.String, ReadProperty(Business3PostalProperty));

                        DB.AddInParameter(cmd, "@CustomerServicePhone", DbType.String, ReadProperty(CustomerServicePhoneProperty));
                        DB.AddInParameter(cmd, "@ExecutiveOfficePhone", DbType.String, ReadProperty(ExecutiveOfficePhoneProperty));
                        DB.AddInParameter(cmd, "@FaxPhone", DbType.String, ReadProperty(FaxPhoneProperty));
                        DB.AddInParameter(cmd, "@HRPhone", DbType.String, ReadProperty(HRPhoneProperty));
                        DB.AddInParameter(cmd, "@MainPhone", DbType.String, ReadProperty(MainPhoneProperty));
                        DB.AddInParameter(cmd, "@MarketingPhone", DbType.String, ReadProperty(MarketingPhoneProperty));
                        DB.AddInParameter(cmd, "@OtherPhone", DbType.String, ReadProperty(OtherPhoneProperty));
                        DB.AddInParameter(cmd, "@SalesPhone", DbType.String, ReadProperty(SalesPhoneProperty));
                        DB.AddInParameter(cmd, "@SecurityPhone", DbType.String, ReadProperty(SecurityPhoneProperty));
                        DB.AddInParameter(cmd, "@TechnicalSupportPhone", DbType.String, ReadProperty(TechnicalSupportPhoneProperty));
                        DB.AddInParameter(cmd, "@TollFreePhone", DbType.String, ReadProperty(TollFreePhoneProperty));
                        DB.AddInParameter(cmd, "@WebSite", DbType.String, ReadProperty(WebSiteProperty));

                        DB.AddInParameter(cmd, "@IndustryType", DbType.Guid, ReadProperty(IndustryTypeProperty).Id);
                        DB.AddInParameter(cmd, "@AccountManagerId", DbType.Guid, ReadProperty(AccountManagerIdProperty).Id);
                        DB.AddInParameter(cmd, "@SalesRepId", DbType.Guid, ReadProperty(SalesRepIdProperty).Id);
                        DB.AddInParameter(cmd, "@AccountType", DbType.Guid, ReadProperty(AccountTypeProperty).Id);
                        DB.AddInParameter(cmd, "@CustomerStatus", DbType.Guid, ReadProperty(CustomerStatusProperty).Id);
                        DB.AddInParameter(cmd, "@SalesRegion", DbType.Guid, ReadProperty(SalesRegionProperty).Id);
                        DB.AddInParameter(cmd, "@AllowEngagement", DbType.Boolean, ReadProperty(AllowEngagementProperty));
                        DB.AddInParameter(cmd, "@AvailableToAll", DbType.Boolean, ReadProperty(AvailableToAllProperty));
                        DB.AddInParameter(cmd, "@UserDefinedCustomerId", DbType.String, ReadProperty(UserDefinedCustomerIdProperty));

                        DB.AddInParameter(cmd, "@CampaignId", DbType.Guid, ReadProperty(CampaignIdProperty).Id);
                        DB.AddInParameter(cmd, "@TelemarketerId", DbType.Guid, ReadProperty(TelemarketerIdProperty).Id);
                        DB.AddInParameter(cmd, "@Qualified", DbType.Boolean, ReadProperty(QualifiedProperty));
                        DB.AddInParameter(cmd, "@SalesStatus", DbType.String, ReadProperty(SalesStatusProperty).Id);

                        DB.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);

                        DB.AddInParameter(cmd, "@Reference", DbType.Boolean, ReadProperty(ReferenceProperty));
                        DB.AddInParameter(cmd, "@Employees", DbType.Guid, ReadProperty(EmployeesProperty).Id);
                        DB.AddInParameter(cmd, "@AnnualRevenue", DbType.Guid, ReadProperty(AnnualRevenueProperty).Id);

                        DB.AddInParameter(cmd, "@Business1AddressLine2", DbType.String, ReadProperty(Business1AddressLine2Property));

                        DB.AddInParameter(cmd, "@Business1AddressLine3", DbType.String, ReadProperty(Business1AddressLine3Property));

                        DB.AddInParameter(cmd, "@Business2AddressLine2", DbType.String, ReadProperty(Business2AddressLine2Property));

                        DB.AddInParameter(cmd, "@Business2AddressLine3", DbType.String, ReadProperty(Business2AddressLine3Property));

                        DB.AddInParameter(cmd, "@Business3AddressLine2", DbType.String, ReadProperty(Business3AddressLine2Property));

                        DB.AddInParameter(cmd, "@Business3AddressLine3", DbType.String, ReadProperty(Business3AddressLine3Property));

                        DB.AddInParameter(cmd, "@SANSurveyCustomer", DbType.Boolean, ReadProperty(SanSurveyCustomerProperty));

                        DB.AddInParameter(cmd, "@AllowReportCard", DbType.Boolean, ReadProperty(AllowReportCardProperty));
                        DB.AddInParameter(cmd, "@ParentCustomerId", DbType.Guid, ReadProperty(ParentCustomerIdProperty).Id);
                        DB.AddInParameter(cmd, "@ChildCount", DbType.Decimal, ReadProperty(ChildCountProperty));
                        DB.AddInParameter(cmd, "@AlternateName", DbType.String, ReadProperty(AlternateNameProperty));

                        DB.AddInParameter(cmd, "@LCID", DbType.Int16, ReadProperty(LcidProperty));

                        DB.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, ReadProperty(TaxExemptProperty));
                        DB.AddInParameter(cmd, "@TaxExemptID", DbType.String, ReadProperty(TaxExemptIdProperty));
                        DB.AddInParameter(cmd, "@Business1WorkLocationGroupId", DbType.Guid, ReadProperty(Business1WorkLocationGroupIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business1WorkLocationId", DbType.Guid, ReadProperty(Business1WorkLocationIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business2WorkLocationGroupId", DbType.Guid, ReadProperty(Business2WorkLocationGroupIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business2WorkLocationId", DbType.Guid, ReadProperty(Business2WorkLocationIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business3WorkLocationGroupId", DbType.Guid, ReadProperty(Business3WorkLocationGroupIdProperty).Id);
                        DB.AddInParameter(cmd, "@Business3WorkLocationId", DbType.Guid, ReadProperty(Business3WorkLocationIdProperty).Id);
                        DB.AddInParameter(cmd, "@UserMetaTags", DbType.String, ReadProperty(UserMetaTagsProperty));
                        DB.AddInParameter(cmd, "@SystemMetaTags", DbType.String, ReadProperty(SystemMetaTagsProperty));
                        DB.AddInParameter(cmd, "@StaffingVendor", DbType.Boolean, ReadProperty(StaffingVendorProperty));
                        DB.AddInParameter(cmd, "@VATRegNumber", DbType.String, ReadProperty(VatRegNumberProperty));

                        // SqlClient binds parameters by name, so adding @CustomerId last does not
                        // matter.
                        DB.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));


                        cmd.ExecuteNonQuery();


                    }
                    // The snapshot was taken when the record was fetched; a changed sales-status
                    // code adds one history item before the children are saved.
                    if (!((IdentityField<string>)OriginalValues[CustomerEntity.SalesStatusProperty.Name].Value).Id.Equals(this.SalesStatus.Id))
                    {
                        this.CustomerSalesStatusHistories.NewCustomerSalesStatusHistoryItem().SalesStatus = new IdentityField<String>(this.SalesStatus.Id);
                    }
                    // Adds an update trace entry to Histories, lazy-loading the list if needed.
                    CreateTraceHistoryRecordForUpdate();

                    // Child lists loaded during fetch, and any lazy list that was read, are saved
                    // inside the same transaction.
                    FieldManager.UpdateChildren(trans);

                    // Commits the row update, the history items and the child saves together.
                    trans.Commit();
                }

                catch (Exception)
                {
                    // Rolls back every write in this transaction and rethrows the original
                    // exception.
                    trans.Rollback();
                    throw;
                }

                cn.Close();
            }
        }
        #endregion Update

        #region Self Delete

        /// <summary>
        /// Self deletes the <see cref="CPBusinessBase{CustomerEntity}"/> object from database.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Reuses the criteria-based delete with this object's own id, so deleting through the
            // object and through DeleteCustomer take the same path.
            DataPortal_Delete(new SingleCriteria<CustomerEntity, System.Guid>(this.CustomerId));
        }

        #endregion Self Delete

        #region Delete

        /// <summary>
        /// Deletes the <see cref="CPBusinessBase{CustomerEntity}"/> object from database.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<CustomerEntity, System.Guid> criteria)
        {


            // Receives the access number returned by the delete procedure.
            Int16 Access = 0;
            // Stays false unless the procedure reports a deletion, so a call that deletes nothing
            // ends in the warning below.
            Boolean Deleted = false;
            // UpdatedBy is loaded from the logged-in user only so that its DBValue can be passed
            // as @ResourceId.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Database DB = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)DB.CreateConnection())
            {
                cn.Open();
                // The delete procedure runs on its own connection without a transaction.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "DeleteCustomer"))
                {
                    cmd.Connection = cn;
                    DB.AddInParameter(cmd, "@customerid", DbType.Guid, criteria.Value);
                    DB.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // Both output parameters are registered with sizes 1000 and 1; the procedure
                    // fills them.
                    DB.AddOutParameter(cmd, "@accessnum", DbType.Int32, 1000);
                    DB.AddOutParameter(cmd, "@deleted", DbType.Boolean, 1);

                    cmd.ExecuteNonQuery();

                    // Convert.ToInt16 throws an OverflowException if the procedure returns an
                    // access number above 32767, and an InvalidCastException for a database null.
                    Access = Convert.ToInt16(DB.GetParameterValue(cmd, "@accessnum"));
                    // A database null in @deleted makes Convert.ToBoolean throw an
                    // InvalidCastException.
                    Deleted = Convert.ToBoolean(DB.GetParameterValue(cmd, "@deleted"));
                }

                cn.Close();
            }

            if (!Deleted)
            {
                // Stops before the associated-entity cleanup, so a customer that was not deleted
                // keeps its linked records.
                throw new RecordNotDeletedWarning();
            }
            //Delete Entities associated 
            using (SqlConnection cn = (SqlConnection)DB.CreateConnection())
            {
                // The cleanup uses a second connection and no transaction, so a failure here
                // leaves the customer deletion in place.
                cn.Open();
                // Removes records linked under the entity code "CUS", the same code used to load
                // team folders.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(DB, "UDF_DeleteEntities"))
                {
                    cmd.Connection = cn;
                    DB.AddInParameter(cmd, "@Entity", DbType.String, "CUS");
                    DB.AddInParameter(cmd, "@EntityId", DbType.Guid, criteria.Value);
                    cmd.ExecuteNonQuery();
                }
                cn.Close();
            }
        }

        #endregion Delete

        #region IsValidParentCustomer

        /// <summary>
        /// Use this method to Check if the customer is a valid Child of the Parent 
        /// </summary>
        public static bool IsValidParentID(string parentId, string childId)
        {
            // Stays false unless the query returns at least one row.
            bool ValidID = false;

            // A static helper that needs no loaded customer; it builds its own database and
            // command.
            Database DB = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT * ");
            sb.Append("FROM CustomerRelation  WITH (NOLOCK) ");
            // Matches a relation row by both ids; the NOLOCK hint lets it read without waiting on
            // locks held by other writers.
            sb.Append("WHERE ChildCustomerID = @ChildCustomerID AND ParentCustomerID = @ParentCustomerID");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(DB, sb.ToString()))
            {
                // Both strings must be GUIDs; the Guid constructor throws a FormatException
                // otherwise and an ArgumentNullException for null.
                DB.AddInParameter(cmd, "@ChildCustomerID", DbType.Guid, new Guid(childId));
                DB.AddInParameter(cmd, "@ParentCustomerID", DbType.Guid, new Guid(parentId));

                //Load the base properties
                using (var dr = new CPSafeDataReader(DB.ExecuteReader(cmd)))
                {
                    // Only the existence of a first row matters; its columns are never read.
                    if (dr.Read())
                    {
                        ValidID = true;
                    }
                }
            }
            // True means the child-parent pair is recorded in CustomerRelation.
            return ValidID;

        }
        #endregion
        #endregion Data Access

        #region UX Helper

        /// <summary>
        /// Holds property snapshots keyed by property name; only the sales status is stored. Insert
        /// and update index it directly, so SetupPropertyTracking must have run first, as it does
        /// in every create and fetch path here.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Resets the snapshot dictionary each time, so calling it again moves the baseline to the
        /// current values.
        /// </summary>
        public void SetupPropertyTracking()
        {
            OriginalValues = new MobileDictionary<string, IDataField>();
            // A null sales status is snapshotted as an identity field with an empty-string id, so
            // a new customer that later gets "P" compares "" with "P" and records history.
            DataField<IdentityField<string>> salesStatus = this.ReadProperty(SalesStatusProperty) == null ? new DataField<IdentityField<string>>(new IdentityField<string>(string.Empty)) : new DataField<IdentityField<string>>(this.ReadProperty(SalesStatusProperty));
            OriginalValues.Add(SalesStatusProperty.Name, salesStatus);
        }

        /// <summary>
        /// Appends one trace entry for a newly inserted customer; it is saved by UpdateChildren in
        /// the insert transaction.
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
            var newHistoryItem = this.Histories.NewHistoryItem(this.CustomerId);
            // Every trace entry from this class uses the history type "Company" and filter 0.
            newHistoryItem.CustomerHistoryType = "Company";
            newHistoryItem.Filter = 0;
            // The trace text is built by GenerateTraceForInsert, which makes its own page-content
            // and resource lookups.
            newHistoryItem.Trace = GenerateTraceForInsert();
            // HistoryComment, which has no column of its own, becomes the entry's comment.
            newHistoryItem.Comments = this.HistoryComment;
            // The entry's creator is the logged-in user, parsed from the global context like the
            // other user fields.
            newHistoryItem.CreatedBy = new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            this.Histories.Add(newHistoryItem);
        }

        /// <summary>
        /// Builds a pipe-separated trace string from one page-content text and the active resource
        /// name of the logged-in user.
        /// </summary>
        public string GenerateTraceForInsert()
        {
            var traceMessage = new StringBuilder();
            string userName;
            // Fetches the single text under "64466" separately, even though the rules loader also
            // asked for this key.
            var pc = PageContentNameValueList.GetStrings(new[] { "64466" });
            //Fetch session user's resource name
            userName = ResourceInfo.GetActiveResource(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())).Name;
            // Produces four fields separated by pipes, the third empty; for example, a text "X"
            // and user name "Y" give "X|2||Y".
            traceMessage.AppendFormat("{0}|2||{1}", pc.GetPageContentValue("64466"), userName);
            return traceMessage.ToString();
        }

        /// <summary>
        /// Mirrors the insert trace record but takes its text from GenerateTraceForUpdate.
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
            var newHistoryItem = this.Histories.NewHistoryItem(this.CustomerId);
            newHistoryItem.CustomerHistoryType = "Company";
            newHistoryItem.Filter = 0;
            newHistoryItem.Trace = GenerateTraceForUpdate();
            newHistoryItem.Comments = this.HistoryComment;
            newHistoryItem.CreatedBy = new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            this.Histories.Add(newHistoryItem);
        }

        /// <summary>
        /// Same format as the insert trace, using the text under "75338".
        /// </summary>
        public string GenerateTraceForUpdate()
        {
            var traceMessage = new StringBuilder();
            string userName;
            var pc = PageContentNameValueList.GetStrings(new[] { "75338" });
            //Fetch session user's resource name
            userName = ResourceInfo.GetActiveResource(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())).Name;
            // For a text "X" and user name "Y" the result is "X|2||Y", just as for insert.
            traceMessage.AppendFormat("{0}|2||{1}", pc.GetPageContentValue("75338"), userName);
            return traceMessage.ToString();
        }
        
        #endregion UX Helper

        #region Nested Helper Classes

        /// <summary>
        /// Object-level rule tying the telemarketer to a sales-status code; it reports its error
        /// against the object rather than one property.
        /// </summary>
        private class ValidateTelemarkerRule : CPBusinessRule
        {
            /// <summary>
            /// A null primary property makes this an object rule, which CSLA runs during a full
            /// CheckRules.
            /// </summary>
            public ValidateTelemarkerRule()
                : base(null)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                CustomerEntity target = (CustomerEntity)context.Target;
                // Only the code "P" triggers the check; every other status passes without looking
                // at the telemarketer.
                if (target.SalesStatus.Id.Equals("P"))
                {
                    // Both a null Id and Guid.Empty count as no telemarketer.
                    if (target.TelemarketerId.Id == null ||
                        target.TelemarketerId.Id == Guid.Empty)
                    {
                        // Fetches the message text for "92411" on each failure.
                        var pc = PageContentNameValueList.GetStrings(new[] { "92411" });
                        string message = pc.GetPageContentValue("92411");
                        context.AddErrorResult(message);

                    }
                }
            }
        }

        /// <summary>
        /// Validate tax exemption id
        /// </summary>
        private class ValidateTaxExemptRule : CPBusinessRule
        {
            /// <summary>
            /// Also an object rule with no primary property, run by the full rule check.
            /// </summary>
            public ValidateTaxExemptRule()
                : base(null)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                CustomerEntity target = (CustomerEntity)context.Target;
                // Fails only when the customer is tax exempt and the exemption id is empty or
                // whitespace; a non-exempt customer may leave it blank.
                if (target.TaxExempt.Equals(true) && target.TaxExemptID.Trim().Length == 0)
                {
                    // The message comes from the text under "93812".
                    var pc = PageContentNameValueList.GetStrings(new[] { "93812" });
                    string message = pc.GetPageContentValue("93812");
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Validate available to settings
        /// </summary>
        private class ValidateAvailableToRule : CPBusinessRule
        {
            /// <summary>
            /// Object rule checking that a customer hidden from everyone has at least one
            /// available-to entry.
            /// </summary>
            public ValidateAvailableToRule()
                : base(null)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                CustomerEntity target = (CustomerEntity)context.Target;
                // Passes whenever AvailableToAll is true, whatever the list holds; with false it
                // needs a non-empty list.
                if (target.AvailableToAll.Equals(false) && target.CustomerAvailableToEntities.Count == 0)
                {
                    var pc = PageContentNameValueList.GetStrings(new[] { "95816" });
                    // Fetches the singular caption description for "Resource", used as a
                    // substitution value in the message.
                    var cmd = GetDescriptionCommand.GetCaptionDescription("SingularTitle",
                                                        "Resource");

                    // Passes the text found under "95816", together with that caption description,
                    // to the GetPageContentValue overload that takes arguments; its result becomes
                    // the error message.
                    string message = pc.GetPageContentValue(pc.GetPageContentValue("95816"),
                                                            new[] { cmd.Description });
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Criteria for the lead-based create; being serializable with registered properties, its
        /// values travel through the data portal to DataPortal_Create.
        /// </summary>
        [System.Serializable]
        protected internal class CriteriaNewCustomerFromLead : CPCriteriaBase<CriteriaNewCustomerFromLead>
        {
            //This is the properties for the data needed to find the record
            internal System.Guid NewCustomerId
            {
                // Each property stores its value through the managed fields registered at the
                // bottom of the class.
                get { return ReadProperty(NewCustomerIdProperty); }
                set { LoadProperty(NewCustomerIdProperty, value); }
            }
            internal System.String SalesStatus
            {
                // The sales status travels as the bare code that DataPortal_Create wraps in an
                // identity field.
                get { return ReadProperty(SalesStatusProperty); }
                set { LoadProperty(SalesStatusProperty, value); }
            }
            internal System.String TelemarketerId
            {
                // The telemarketer id travels as a string and is converted to a Guid only if it is
                // not blank.
                get { return ReadProperty(TelemarketerIdProperty); }
                set { LoadProperty(TelemarketerIdProperty, value); }
            }
            internal System.String SalesRepId
            {
                // The sales-rep id also travels as a string and is converted the same way.
                get { return ReadProperty(SalesRepIdProperty); }
                set { LoadProperty(SalesRepIdProperty, value); }
            }
            /// <summary>
            /// A parameterless constructor for the data portal's serializer.
            /// </summary>
            internal CriteriaNewCustomerFromLead() : base()
                {}
            /// <summary>
            /// Copies the factory arguments into the managed properties in one step.
            /// </summary>
            internal CriteriaNewCustomerFromLead( System.Guid newCustomerId, string salesStatus, string telemarketerId, string salesRepId) : base()
            {
                this.NewCustomerId = newCustomerId;
                this.SalesStatus = salesStatus;
                this.TelemarketerId = telemarketerId;
                this.SalesRepId = salesRepId;

            }
            
            /// <summary>
            /// Static fields are initialized before any constructor runs, so the registrations work
            /// although they are declared after the properties and constructors.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewCustomerIdProperty = RegisterProperty<Guid>(c => c.NewCustomerId);
            public static readonly PropertyInfo<System.String> SalesStatusProperty = RegisterProperty<System.String>(c => c.SalesStatus);
            public static readonly PropertyInfo<System.String> TelemarketerIdProperty = RegisterProperty<System.String>(c => c.TelemarketerId);
            public static readonly PropertyInfo<System.String> SalesRepIdProperty = RegisterProperty<System.String>(c => c.SalesRepId);

        }

        /// <summary>
        /// Criteria for the fetch overload that passes the bypass flag to the procedure.
        /// </summary>
        [System.Serializable]
        protected internal class CriteriaGetCustomer : CPCriteriaBase<CriteriaGetCustomer>
        {
            internal Guid CustomerId
            {
                // The customer id the fetch sends as @CustomerId.
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal bool BypassAccessCheck
            {
                // Sent to the procedure as @BypassAccessCheck; only this criteria type sends it.
                get { return ReadProperty(BypassAccessCheckProperty); }
                set { LoadProperty(BypassAccessCheckProperty, value); }
            }

            /// <summary>
            /// A parameterless constructor for the data portal's serializer.
            /// </summary>
            internal CriteriaGetCustomer() : base()
            {}

            /// <summary>
            /// Stores the id and flag given to GetCustomer(Guid, bool).
            /// </summary>
            internal CriteriaGetCustomer(Guid customerId, bool byPassAccessCheck) : base()
            {
                this.CustomerId = customerId;
                this.BypassAccessCheck = byPassAccessCheck;
            }

            /// <summary>
            /// Registered separately from the entity's own CustomerIdProperty, as a field of this
            /// criteria type.
            /// </summary>
            public static readonly Csla.PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public static readonly Csla.PropertyInfo<bool> BypassAccessCheckProperty = RegisterProperty<bool>(c => c.BypassAccessCheck);
        }

        #endregion Nested Helper Classes
    }
}
