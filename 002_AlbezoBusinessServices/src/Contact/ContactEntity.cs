/*
 * Holds one contact as a CSLA business object whose properties are backed by registered
 * PropertyInfo fields, with validation rules built from metadata and page-content labels. Static
 * factories go through DataPortal, which picks the DataPortal_Create, Fetch, Insert, Update or
 * Delete overload by criteria type. A fetch reads five result sets from one stored procedure in a
 * fixed order. Insert and update write the Contact row, add a customer history item and save the
 * child fields inside one DbTransaction. Several steps read the logged-in user Guid from
 * Csla.ApplicationContext.GlobalContext, so it must be set before any fetch, save, delete or
 * trace. Guest access drives web-password generation and license bookkeeping, and three password
 * factories each run one SQL statement without loading the entity.
 */
using System;
using System.Web;
using Albezo.CommonServices.BO;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Transactions;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using System.Drawing.Imaging;
using Albezo.CommonServices;
using Albezo.CommonServices.Shared;
using Albezo.BusinessServices;
using Albezo.BusinessServices.Customer;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using If=System.Data.SqlClient;

namespace Albezo.BusinessServices.Contact
{
    [Serializable()]
    public partial class ContactEntity : CPBusinessBase<ContactEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {
        #region Properties

        /// <summary>
        /// Gets or sets the Contact Id
        /// </summary>
        public System.Guid ContactId
		{
			// Every property here uses the same pattern. GetProperty and SetProperty go through
			// the registered PropertyInfo, so CSLA can apply authorization, mark the object dirty
			// and run the rules attached to that property. The data-access code further down uses
			// LoadProperty and ReadProperty on the same PropertyInfo fields, which skip those
			// checks and leave the dirty state alone while the database values are copied in or
			// out.
			get { return GetProperty(ContactIdProperty); }
			 set { SetProperty(ContactIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Resource Id
        /// </summary>
        public System.Guid ResourceId
		{
			get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Prefix
        /// </summary>
        public string Prefix
		{
			get { return GetProperty(PrefixProperty); }
			 set { SetProperty(PrefixProperty, value); }
        }

        /// <summary>
        /// Gets or sets the First Name
        /// </summary>
        public string FirstName
		{
			get { return GetProperty(FirstNameProperty); }
			 set { SetProperty(FirstNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Middle Name
        /// </summary>
        public string MiddleName
		{
			get { return GetProperty(MiddleNameProperty); }
			 set { SetProperty(MiddleNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Last Name
        /// </summary>
        public string LastName
		{
			get { return GetProperty(LastNameProperty); }
			 set { SetProperty(LastNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Suffix
        /// </summary>
        public string Suffix
		{
			get { return GetProperty(SuffixProperty); }
			 set { SetProperty(SuffixProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Type
        /// </summary>
        public IdentityField<Guid?> ContactType
		{
			// ContactType wraps a nullable Guid key in IdentityField. Fetch fills it from the
			// ContactType and ContactTypeName columns, and Insert and Update send only its
			// DBValue, as a Guid parameter.
			get { return GetProperty<IdentityField<Guid?>>(ContactTypeProperty); }
			 set { SetProperty<IdentityField<Guid?>>(ContactTypeProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Description
        /// </summary>
        public string Description
		{
			get { return GetProperty(DescriptionProperty); }
			 set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Title
        /// </summary>
        public string Title
        {
            get { return GetProperty(TitleProperty); }
            set { SetProperty(TitleProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Department
        /// </summary>
        public string Department
		{
			get { return GetProperty(DepartmentProperty); }
			 set { SetProperty(DepartmentProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Office
        /// </summary>
        public string Office
		{
			get { return GetProperty(OfficeProperty); }
			 set { SetProperty(OfficeProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Profession
        /// </summary>
        public string Profession
		{
			get { return GetProperty(ProfessionProperty); }
			 set { SetProperty(ProfessionProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Manager Name
        /// </summary>
        public string ManagerName
		{
			get { return GetProperty(ManagerNameProperty); }
			 set { SetProperty(ManagerNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Assistant Name
        /// </summary>
        public string AssistantName
		{
			get { return GetProperty(AssistantNameProperty); }
			 set { SetProperty(AssistantNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Nick Name
        /// </summary>
        public string NickName
		{
			get { return GetProperty(NickNameProperty); }
			 set { SetProperty(NickNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Spouse Name
        /// </summary>
        public string SpouseName
		{
			get { return GetProperty(SpouseNameProperty); }
			 set { SetProperty(SpouseNameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Birthday
        /// </summary>
        public SmartDate Birthday
		{
			// Birthday and Anniversary are SmartDate values. Insert and Update write them through
			// DBValue, so an empty date is stored as DBNull rather than as a DateTime.
			get { return GetProperty(BirthdayProperty); }
			 set { SetProperty(BirthdayProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Anniversary
        /// </summary>
        public SmartDate Anniversary
		{
			get { return GetProperty(AnniversaryProperty); }
			 set { SetProperty(AnniversaryProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business Address
        /// </summary>
        public string BusinessAddress
		{
			get { return GetProperty(BusinessAddressProperty); }
			 set { SetProperty(BusinessAddressProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business City
        /// </summary>
        public string BusinessCity
		{
			get { return GetProperty(BusinessCityProperty); }
			 set { SetProperty(BusinessCityProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business Province
        /// </summary>
        public IdentityField<System.Guid> BusinessProvince
		{
			// The province fields carry a Guid key plus the name and abbreviation columns read in
			// Fetch. Only the key reaches the database, through DBValue as a Guid parameter.
			get { return GetProperty<IdentityField<Guid>>(BusinessProvinceProperty); }
			 set { SetProperty<IdentityField<Guid>>(BusinessProvinceProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business Country
        /// </summary>
        public IdentityField<string> BusinessCountry
		{
			// The country fields hold a string code rather than a Guid. AddRules limits the code
			// to 3 characters, Fetch reads it with GetCodeField, and Insert and Update send it as
			// AnsiString.
			get { return GetProperty<IdentityField<string>>(BusinessCountryProperty); }
			 set { SetProperty<IdentityField<string>>(BusinessCountryProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business Postal
        /// </summary>
        public string BusinessPostal
		{
			get { return GetProperty(BusinessPostalProperty); }
			 set { SetProperty(BusinessPostalProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home Address
        /// </summary>
        public string HomeAddress
		{
			get { return GetProperty(HomeAddressProperty); }
			 set { SetProperty(HomeAddressProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home City
        /// </summary>
        public string HomeCity
		{
			get { return GetProperty(HomeCityProperty); }
			 set { SetProperty(HomeCityProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home Province
        /// </summary>
        public IdentityField<System.Guid> HomeProvince
		{
			get { return GetProperty<IdentityField<Guid>>(HomeProvinceProperty); }
			 set { SetProperty<IdentityField<Guid>>(HomeProvinceProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home Country
        /// </summary>
        public IdentityField<string> HomeCountry
		{
			get { return GetProperty<IdentityField<string>>(HomeCountryProperty); }
			 set { SetProperty<IdentityField<string>>(HomeCountryProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home Postal
        /// </summary>
        public string HomePostal
		{
			get { return GetProperty(HomePostalProperty); }
			 set { SetProperty(HomePostalProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other Address
        /// </summary>
        public string OtherAddress
		{
			get { return GetProperty(OtherAddressProperty); }
			 set { SetProperty(OtherAddressProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other City
        /// </summary>
        public string OtherCity
		{
			get { return GetProperty(OtherCityProperty); }
			 set { SetProperty(OtherCityProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other Province
        /// </summary>
        public IdentityField<System.Guid> OtherProvince
		{
			get { return GetProperty<IdentityField<Guid>>(OtherProvinceProperty); }
			 set { SetProperty<IdentityField<Guid>>(OtherProvinceProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other Country
        /// </summary>
        public IdentityField<string> OtherCountry
		{
			get { return GetProperty<IdentityField<string>>(OtherCountryProperty); }
			 set { SetProperty<IdentityField<string>>(OtherCountryProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other Postal
        /// </summary>
        public string OtherPostal
		{
			get { return GetProperty(OtherPostalProperty); }
			 set { SetProperty(OtherPostalProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Assistant Phone
        /// </summary>
        public string AssistantPhone
		{
			get { return GetProperty(AssistantPhoneProperty); }
			 set { SetProperty(AssistantPhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business Phone
        /// </summary>
        public string BusinessPhone
		{
			get { return GetProperty(BusinessPhoneProperty); }
			 set { SetProperty(BusinessPhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Business Phone2
        /// </summary>
        public string BusinessPhone2
		{
			get { return GetProperty(BusinessPhone2Property); }
			 set { SetProperty(BusinessPhone2Property, value); }
        }

        /// <summary>
        /// Gets or sets the Business Fax
        /// </summary>
        public string BusinessFax
		{
			get { return GetProperty(BusinessFaxProperty); }
			 set { SetProperty(BusinessFaxProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Car Phone
        /// </summary>
        public string CarPhone
		{
			get { return GetProperty(CarPhoneProperty); }
			 set { SetProperty(CarPhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home Phone
        /// </summary>
        public string HomePhone
		{
			get { return GetProperty(HomePhoneProperty); }
			 set { SetProperty(HomePhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Home Phone2
        /// </summary>
        public string HomePhone2
		{
			get { return GetProperty(HomePhone2Property); }
			 set { SetProperty(HomePhone2Property, value); }
        }

        /// <summary>
        /// Gets or sets the Home Fax
        /// </summary>
        public string HomeFax
		{
			get { return GetProperty(HomeFaxProperty); }
			 set { SetProperty(HomeFaxProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Manager Phone
        /// </summary>
        public string ManagerPhone
		{
			get { return GetProperty(ManagerPhoneProperty); }
			 set { SetProperty(ManagerPhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Mobile Phone
        /// </summary>
        public string MobilePhone
		{
			get { return GetProperty(MobilePhoneProperty); }
			 set { SetProperty(MobilePhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other Phone
        /// </summary>
        public string OtherPhone
		{
			get { return GetProperty(OtherPhoneProperty); }
			 set { SetProperty(OtherPhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Other Fax
        /// </summary>
        public string OtherFax
		{
			get { return GetProperty(OtherFaxProperty); }
			 set { SetProperty(OtherFaxProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Pager
        /// </summary>
        public string Pager
		{
			get { return GetProperty(PagerProperty); }
			 set { SetProperty(PagerProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Primary Phone
        /// </summary>
        public string PrimaryPhone
		{
			get { return GetProperty(PrimaryPhoneProperty); }
			 set { SetProperty(PrimaryPhoneProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Email1
        /// </summary>
        public string Email1
		{
			get { return GetProperty(Email1Property); }
			 set { SetProperty(Email1Property, value); }
        }

        /// <summary>
        /// Gets or sets the Email2
        /// </summary>
        public string Email2
		{
			get { return GetProperty(Email2Property); }
			 set { SetProperty(Email2Property, value); }
        }

        /// <summary>
        /// Gets or sets the Email3
        /// </summary>
        public string Email3
		{
			get { return GetProperty(Email3Property); }
			 set { SetProperty(Email3Property, value); }
        }

        /// <summary>
        /// Gets or sets the Web Address
        /// </summary>
        public string WebAddress
		{
			get { return GetProperty(WebAddressProperty); }
			 set { SetProperty(WebAddressProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Web Password
        /// </summary>
        public string WebPassword
		{
			// DataPortal_Insert and DataPortal_Update fill WebPassword with an encrypted generated
			// value when guest access is present and the field is empty. DataPortal_Update sets it
			// to null when no GuestAccess object is loaded. UpdatePassword writes to the same
			// column directly.
			get { return GetProperty(WebPasswordProperty); }
			 set { SetProperty(WebPasswordProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Text1
        /// </summary>
        public string ContactText1
		{
			get { return GetProperty(ContactText1Property); }
			 set { SetProperty(ContactText1Property, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Text2
        /// </summary>
        public string ContactText2
		{
			get { return GetProperty(ContactText2Property); }
			 set { SetProperty(ContactText2Property, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Text3
        /// </summary>
        public string ContactText3
		{
			get { return GetProperty(ContactText3Property); }
			 set { SetProperty(ContactText3Property, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Code1
        /// </summary>
        public IdentityField<Guid?> ContactCode1
		{
			// The three code fields each hold a nullable Guid key, and each is paired in Fetch
			// with its own description column.
			get { return GetProperty<IdentityField<Guid?>>(ContactCode1Property); }
			 set { SetProperty<IdentityField<Guid?>>(ContactCode1Property, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Code2
        /// </summary>
        public IdentityField<Guid?> ContactCode2
		{
			get { return GetProperty<IdentityField<Guid?>>(ContactCode2Property); }
			 set { SetProperty<IdentityField<Guid?>>(ContactCode2Property, value); }
        }

        /// <summary>
        /// Gets or sets the Contact Code3
        /// </summary>
        public IdentityField<Guid?> ContactCode3
        {
            get { return GetProperty<IdentityField<Guid?>>(ContactCode3Property); }
            set { SetProperty<IdentityField<Guid?>>(ContactCode3Property, value); }
        }

        /// <summary>
        /// Gets or sets the Available To All
        /// </summary>
        public bool AvailableToAll
        {
            // Both create paths load true here, and Fetch replaces it with the stored column.
            // Insert and Update write it as a Boolean parameter.
            get { return GetProperty(AvailableToAllProperty); }
            set { SetProperty(AvailableToAllProperty, value); }
        }

		/// <summary>
		/// Gets or sets the Created On
		/// </summary>
        public SmartDate CreatedOn
		{
			// CreatedOn and UpdatedOn are stamped by GetDate() inside the SQL text and are never
			// passed as parameters. After a save, the in-memory values still hold whatever was
			// loaded before it.
			get { return GetProperty(CreatedOnProperty); }
			set { SetProperty(CreatedOnProperty, value); }
		}

		/// <summary>
		/// Gets Created By
		/// </summary>
        public IdentityField<System.Guid> CreatedBy
		{
			// CreatedBy has no setter. DataPortal_Insert loads it with the logged-in user and
			// Fetch reads it back. IsCreator is derived by comparing its Id with the logged-in
			// user.
			get { return GetProperty<IdentityField<Guid>>(CreatedByProperty); }
		}

		/// <summary>
		/// Gets or sets the Updated On
		/// </summary>
        public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
			set { SetProperty(UpdatedOnProperty, value); }
		}

		/// <summary>
		/// Gets Updated By
		/// </summary>
		public IdentityField<Guid?> UpdatedBy
		{
			// UpdatedBy is reloaded with the logged-in user at the start of every insert, update
			// and delete, so its earlier value is never sent to the database.
			get { return GetProperty<IdentityField<Guid?>>(UpdatedByProperty); }
		}

        /// <summary>
        /// Gets or sets the Deleted
        /// </summary>
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Reference
        /// </summary>
        public bool CustomerReference
        {
            // CustomerReference is backed by ReferenceProperty, which maps to the Reference column
            // in Fetch, Insert and Update. The property name and the field name therefore differ.
            get { return GetProperty(ReferenceProperty); }
            set { SetProperty(ReferenceProperty, value); }
        }

        /// <summary>
        /// Gets or sets Business Address Line 2
        /// </summary>
        public string BusinessAddressLine2
        {
            get { return GetProperty(BusinessAddressLine2Property); }
            set { SetProperty(BusinessAddressLine2Property, value); }
        }

        /// <summary>
        /// Gets or sets Business Address Line 3
        /// </summary>
        public string BusinessAddressLine3
        {
            get { return GetProperty(BusinessAddressLine3Property); }
            set { SetProperty(BusinessAddressLine3Property, value); }
        }

        /// <summary>
        /// Gets or sets Home Address Line 2
        /// </summary>
        public string HomeAddressLine2
        {
            get { return GetProperty(HomeAddressLine2Property); }
            set { SetProperty(HomeAddressLine2Property, value); }
        }

        /// <summary>
        /// Gets or sets Home Address Line 3
        /// </summary>
        public string HomeAddressLine3
        {
            get { return GetProperty(HomeAddressLine3Property); }
            set { SetProperty(HomeAddressLine3Property, value); }
        }

        /// <summary>
        /// Gets or sets Other Address Line2
        /// </summary>
        public string OtherAddressLine2
        {
            get { return GetProperty(OtherAddressLine2Property); }
            set { SetProperty(OtherAddressLine2Property, value); }
        }

        /// <summary>
        /// Gets or sets Other Address Line 3
        /// </summary>
        public string OtherAddressLine3
        {
            get { return GetProperty(OtherAddressLine3Property); }
            set { SetProperty(OtherAddressLine3Property, value); }
        }

        /// <summary>
        /// Gets or sets Lcid
        /// </summary>
        public short Lcid
        {
            // Lcid is a short. Fetch reads it with GetInt16, and Insert and Update send it to the
            // LCID column as an Int16 parameter.
            get { return GetProperty(LcidProperty); }
            set { SetProperty(LcidProperty, value); }
        }

        /// <summary>
        /// Gets or sets Business Work Location Group Id
        /// </summary>
        public IdentityField<Guid> BusinessWorkLocationGroupId
        {
            // The six work-location fields pair a group with a location for each of the business,
            // home and other addresses. CreateFromCustomer copies them from the customer's
            // Business1, Business2 and Business3 slots.
            get { return GetProperty<IdentityField<Guid>>(BusinessWorkLocationGroupIdProperty); }
            set { SetProperty<IdentityField<Guid>>(BusinessWorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets Business Work LocationId
        /// </summary>
        public IdentityField<Guid> BusinessWorkLocationId
        {
            get { return GetProperty<IdentityField<Guid>>(BusinessWorkLocationIdProperty); }
            set { SetProperty<IdentityField<Guid>>(BusinessWorkLocationIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets Home Work Location Group Id
        /// </summary>
        public IdentityField<Guid> HomeWorkLocationGroupId
        {
            get { return GetProperty<IdentityField<Guid>>(HomeWorkLocationGroupIdProperty); }
            set { SetProperty<IdentityField<Guid>>(HomeWorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets Home Work LocationId
        /// </summary>
        public IdentityField<Guid> HomeWorkLocationId
        {
            get { return GetProperty<IdentityField<Guid>>(HomeWorkLocationIdProperty); }
            set { SetProperty<IdentityField<Guid>>(HomeWorkLocationIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets Other Work Location Group Id
        /// </summary>
        public IdentityField<Guid> OtherWorkLocationGroupId
        {
            get { return GetProperty<IdentityField<Guid>>(OtherWorkLocationGroupIdProperty); }
            set { SetProperty<IdentityField<Guid>>(OtherWorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets Other Work LocationId
        /// </summary>
        public IdentityField<Guid> OtherWorkLocationId
        {
            get { return GetProperty<IdentityField<Guid>>(OtherWorkLocationIdProperty); }
            set { SetProperty<IdentityField<Guid>>(OtherWorkLocationIdProperty, value); }
        }

        /// <summary>
        /// Gets Name
        /// </summary>
        public string Name
        {
            // Name is stored in its own column and has its own 255-character limit in AddRules,
            // apart from the first, middle and last name parts.
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        /// <summary>
        /// Gets Customer Id
        /// </summary>
        public IdentityField<Guid> CustomerId
        {
            // CustomerId's Id is the key passed when building the available-to list, creating
            // guest access and creating history items. It must be loaded before any of those run.
            get { return GetProperty<IdentityField<Guid>>(CustomerIdProperty); }
            set { SetProperty<IdentityField<Guid>>(CustomerIdProperty, value); }
        }

        #endregion //Properties

        #region MetaData

        /// <summary>
        /// Gets the meta data info
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                // A new MetadataCache is built on every read of this property. It uses the same
                // "ContactEntity" key that AddBusinessRules passes to BusinessRulesLoaderCommand.
                return new MetadataCache().Get("ContactEntity");
            }
        }

        #endregion //MetaData

        #region Child Objects

        /// <summary>
        /// Gets or sets the entities the contact is available to
        /// </summary>
        public ContactAvailableToEntityList AvailableToEntities
        {
            // InitializeLists starts this as an empty list. DataPortal_Fetch then replaces it with
            // the second result set of the stored procedure.
            get { return GetProperty(ContactAvailableToEntitiesProperty); }
            set { SetProperty(ContactAvailableToEntitiesProperty, value); }
        }

        /// <summary>
        /// Gets the contact histories, loading them on first use
        /// </summary>
        public CustomerHistoryEntityList Histories
        {
            get
            {
                // FieldExists stays false until the first LoadProperty, so the history query runs
                // at most once per object. Later reads return the same list, including any items
                // the trace methods add during a save.
                if (!FieldManager.FieldExists(ContactHistoriesProperty))
                {
                    // The contact key is read with ReadProperty, so the lookup skips
                    // authorization. The value 1 passed here is the same value the trace methods
                    // set as Filter on new history items.
                    LoadProperty(ContactHistoriesProperty, CustomerHistoryEntityList.GetContactHistories(ReadProperty(ContactIdProperty), 1));
                    // LoadProperty raises no change notification by itself. OnPropertyChanged is
                    // called by hand so anything bound to the object learns that the list is now
                    // present.
                    OnPropertyChanged(ContactHistoriesProperty);
                }
                // After the first load this is a plain GetProperty, so authorization rules on the
                // field still apply to every read.
                return GetProperty(ContactHistoriesProperty);
            }
        }

        /// <summary>
        /// Gets the contact attachments, loading them on first use
        /// </summary>
        public Shared.KnowledgeManagementAttachmentList ContactAttachments
        {
            get
            {
                // Uses the same lazy-load pattern as Histories, keyed by the "CONTACT" entity
                // string and the contact id. The attachments query runs only on first access.
                if (!FieldManager.FieldExists(AttachmentsProperty))
                {
                    LoadProperty(AttachmentsProperty, Shared.KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("CONTACT", ReadProperty(ContactIdProperty)));
                    // The same manual change notification as for Histories, raised only when the
                    // list is first loaded.
                    OnPropertyChanged(AttachmentsProperty);
                }
                return GetProperty(AttachmentsProperty);
            }
        }

        /// <summary>
        /// Gets or sets the MyContact dependent object
        /// </summary>
        public MyContactEntity MyContact
        {
            get { return GetProperty(MyContactProperty); }
            set { SetProperty(MyContactProperty, value); }
        }

        /// <summary>
        /// Gets whether the contact has a MyContact dependent object
        /// </summary>
        public bool HasMyContact
        {
            // Tests the raw field with ReadProperty, so no authorization rule can hide a loaded
            // MyContact. A child that DeleteMyContact has marked for deletion still counts as
            // present, because the property keeps it.
            get { return ReadProperty(MyContactProperty) != null; }
        }

        /// <summary>
        /// Gets or sets the GuestAccess dependent object
        /// </summary>
        public GuestAccessEntity GuestAccess
        {
            get { return GetProperty(GuestAccessProperty); }
            set { SetProperty(GuestAccessProperty, value); }
        }

        /// <summary>
        /// Gets whether the contact has a GuestAccess dependent object
        /// </summary>
        public bool HasGuestAccess
        {
            // A GuestAccess object marked deleted by DeleteGuestAccess still makes this true. That
            // matters in DataPortal_Update, where only a null GuestAccess clears the web password.
            get { return ReadProperty(GuestAccessProperty) != null; }
        }

        /// <summary>
        /// Gets or sets the guest access users
        /// </summary>
        public GuestAccessUserEntityList GuestAccessUsers
        {
            // InitializeLists starts this as an empty list, the fifth result set of
            // DataPortal_Fetch replaces it, and DeleteGuestAccess clears it in memory.
            get { return GetProperty(GuestAccessUsersProperty); }
            set { SetProperty(GuestAccessUsersProperty, value); }
        }

        /// <summary>
        /// Gets or sets the History Comment
        /// </summary>
        public string HistoryComment
        {
            // HistoryComment is not a Contact column. It is copied into the Comments of the
            // history item added on each insert and update.
            get { return GetProperty(HistoryCommentProperty); }
            set { SetProperty(HistoryCommentProperty, value); }
        }

        /// <summary>
        /// Gets or sets whether the contact may be deleted
        /// </summary>
        public bool IsDeleteAllowed
        {
            // Fetch fills this from the CAN_DELETE check, which costs one extra stored procedure
            // call per fetched contact. Both create paths leave it at its default of false.
            get { return GetProperty(IsDeleteAllowedProperty); }
            set { SetProperty(IsDeleteAllowedProperty, value); }
        }

        /// <summary>
        /// Gets whether the logged in user created the contact
        /// </summary>
        public bool IsCreator
        {
            // IsCreator has no setter. Both create paths load true, and after a fetch it is true
            // only when CreatedBy matches the logged-in user.
            get { return GetProperty(IsCreatorProperty); }
        }

        /// <summary>
        /// Gets the team folders, loading them on first use
        /// </summary>
        public TeamFolder.TeamFolderEntityList TeamFolders
        {
            get
            {
                // The team folders use the same lazy pattern, with the short "CON" entity code.
                // DataPortal_Delete passes that same code to UDF_DeleteEntities.
                if (!FieldManager.FieldExists(TeamFoldersProperty))
                {
                    LoadProperty(TeamFoldersProperty, TeamFolder.TeamFolderEntityList.GetTeamFoldersByEntity("CON", ReadProperty(ContactIdProperty)));
                    // Notifies bindings once, when the team-folder list first appears.
                    OnPropertyChanged(TeamFoldersProperty);
                }
                return GetProperty(TeamFoldersProperty);
            }
        }

        #endregion //Child Objects

        #region Add Business Rules
        /// <summary>
		/// Loads the business rules
		/// </summary>
		protected override void AddBusinessRules()
		{
			// The base rules are added first, so the metadata rules and the fixed rules below are
			// added after them.
			base.AddBusinessRules();
			// Both page-content ids are requested in one command. The trace methods read the same
			// two ids again to build the history text.
			var pageList = new Csla.Core.MobileList<string>() {
				"64466",
				"75338",
			};

			// The command returns the page content for those ids and the metadata for the
			// "ContactEntity" key. Either may be null, and AddRules then skips the matching group
			// of rules.
			var pageContentCommand = BusinessRulesLoaderCommand.Execute(pageList, "ContactEntity");
			// AddRules receives the loaded values directly, so this object does no other
			// page-content lookup while its rules are being built.
			this.AddRules(pageContentCommand.PageContent, pageContentCommand.MetaData);
		}

		/// <summary>
		/// Adds the model specific rules
		/// </summary>
		/// <param name="pc">PageContent</param>
		/// <param name="metaData">MetaData Structure</param>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            //add commandBase specific rules
            if (metaData != null)
            {
                // The metadata rules are attached to this object's BusinessRules and FieldManager
                // before any fixed rule, so they are checked alongside the length and email rules.
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
            } 
                
            // Without page content, none of the length or email rules below is added. Only the
            // base and metadata rules then apply.
            if(pc!=null)
            {
                // Each rule pairs a property with the text read from its "X-" page-content key and
                // a maximum length. For example, a 21-character Prefix breaks this limit of 20,
                // and a 51-character FirstName breaks the limit of 50 on the next line.
                BusinessRules.AddRule(new StringMaxLengthRule(PrefixProperty, pc.GetPageContentValue("X-Prefix"), 20));
                BusinessRules.AddRule(new StringMaxLengthRule(FirstNameProperty, pc.GetPageContentValue("X-FirstName"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(MiddleNameProperty, pc.GetPageContentValue("X-MiddleName"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(LastNameProperty, pc.GetPageContentValue("X-LastName"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(SuffixProperty, pc.GetPageContentValue("X-Suffix"), 20));
                BusinessRules.AddRule(new StringMaxLengthRule(TitleProperty, pc.GetPageContentValue("X-Title"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(DepartmentProperty, pc.GetPageContentValue("X-Department"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(OfficeProperty, pc.GetPageContentValue("X-Office"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(ProfessionProperty, pc.GetPageContentValue("X-Profession"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(ManagerNameProperty, pc.GetPageContentValue("X-ManagerName"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(AssistantNameProperty, pc.GetPageContentValue("X-AssistantName"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(NickNameProperty, pc.GetPageContentValue("X-NickName"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(SpouseNameProperty, pc.GetPageContentValue("X-SpouseName"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessAddressProperty, pc.GetPageContentValue("X-BusinessAddress"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessCityProperty, pc.GetPageContentValue("X-BusinessCity"), 50));
                // The three-character country limit applies to the IdentityField<string> code
                // property, not to a plain string like the other fields here.
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessCountryProperty, pc.GetPageContentValue("X-BusinessCountry"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessPostalProperty, pc.GetPageContentValue("X-BusinessPostal"), 20));
                BusinessRules.AddRule(new StringMaxLengthRule(HomeAddressProperty, pc.GetPageContentValue("X-HomeAddress"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(HomeCityProperty, pc.GetPageContentValue("X-HomeCity"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(HomeCountryProperty, pc.GetPageContentValue("X-HomeCountry"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(HomePostalProperty, pc.GetPageContentValue("X-HomePostal"), 20));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherAddressProperty, pc.GetPageContentValue("X-OtherAddress"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherCityProperty, pc.GetPageContentValue("X-OtherCity"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherCountryProperty, pc.GetPageContentValue("X-OtherCountry"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherPostalProperty, pc.GetPageContentValue("X-OtherPostal"), 20));
                // The phone fields share a 25-character limit, while the fax fields and Pager
                // below allow 50.
                BusinessRules.AddRule(new StringMaxLengthRule(AssistantPhoneProperty, pc.GetPageContentValue("X-AssistantPhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessPhoneProperty, pc.GetPageContentValue("X-BusinessPhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessPhone2Property, pc.GetPageContentValue("X-BusinessPhone2"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessFaxProperty, pc.GetPageContentValue("X-BusinessFax"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(CarPhoneProperty, pc.GetPageContentValue("X-CarPhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(HomePhoneProperty, pc.GetPageContentValue("X-HomePhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(HomePhone2Property, pc.GetPageContentValue("X-HomePhone2"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(HomeFaxProperty, pc.GetPageContentValue("X-HomeFax"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(ManagerPhoneProperty, pc.GetPageContentValue("X-ManagerPhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(MobilePhoneProperty, pc.GetPageContentValue("X-MobilePhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherPhoneProperty, pc.GetPageContentValue("X-OtherPhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherFaxProperty, pc.GetPageContentValue("X-OtherFax"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(PagerProperty, pc.GetPageContentValue("X-Pager"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(PrimaryPhoneProperty, pc.GetPageContentValue("X-PrimaryPhone"), 25));
                BusinessRules.AddRule(new StringMaxLengthRule(Email1Property, pc.GetPageContentValue("X-Email1"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(Email2Property, pc.GetPageContentValue("X-Email2"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(Email3Property, pc.GetPageContentValue("X-Email3"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(WebAddressProperty, pc.GetPageContentValue("X-WebAddress"), 100));
                // WebPassword has the widest limit here, 255, matched only by Name. It must also
                // hold the encrypted form produced during a save.
                BusinessRules.AddRule(new StringMaxLengthRule(WebPasswordProperty, pc.GetPageContentValue("X-WebPassword"), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(ContactText1Property, pc.GetPageContentValue("X-ContactText1"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(ContactText2Property, pc.GetPageContentValue("X-ContactText2"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(ContactText3Property, pc.GetPageContentValue("X-ContactText3"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessAddressLine2Property, pc.GetPageContentValue("X-BusinessAddressLine2"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(BusinessAddressLine3Property, pc.GetPageContentValue("X-BusinessAddressLine3"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(HomeAddressLine2Property, pc.GetPageContentValue("X-HomeAddressLine2"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(HomeAddressLine3Property, pc.GetPageContentValue("X-HomeAddressLine3"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherAddressLine2Property, pc.GetPageContentValue("X-OtherAddressLine2"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(OtherAddressLine3Property, pc.GetPageContentValue("X-OtherAddressLine3"), 100));
                // Name has its own 255-character limit, separate from the 50-character limits on
                // the name parts.
                BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("X-Name"), 255));

                //validation rules
                this.BusinessRules.AddRule(new ValidateEmailRule(ContactEntity.Email1Property));
                // The three email rules sit inside the page-content branch, so a missing
                // page-content list drops format checking along with the length limits on those
                // fields.
                this.BusinessRules.AddRule(new ValidateEmailRule(ContactEntity.Email2Property));
                this.BusinessRules.AddRule(new ValidateEmailRule(ContactEntity.Email3Property));        
            }

		}
		#endregion //Add Business Rules

		#region Constructors

		/// <summary>
		/// Create an instance of the ContactEntity class.
		/// </summary>
		public ContactEntity()
		{
			// Turns off CSLA's IEditableObject handling, so data binding's BeginEdit, CancelEdit
			// and EndEdit calls neither snapshot nor roll back this object.
			DisableIEditableObject = true;
		}

        #endregion //Constructors

        #region Factory Methods

        /// <summary>
		/// Creates a new Contact object
		/// </summary>
		/// <returns>Contact Business object</returns>
		public static ContactEntity NewContact()
		{
			// DataPortal chooses the DataPortal_Create overload by criteria type. A SingleCriteria
			// lands in the overload that loads defaults, with a fresh Guid as the contact id.
			return DataPortal.Create<ContactEntity>(new SingleCriteria<ContactEntity, Guid>(Guid.NewGuid()));
		}

		/// <summary>
        /// Creates a new Contact object
		/// </summary>
		/// <param name="newContactId">The Id to use for the new Contact object</param>
		/// <returns>Contact Business object</returns>
        public static ContactEntity NewContact(Guid newContactId)
		{
			// Takes the same route with a caller-chosen id. Nothing on this path checks whether
			// the id is already in use.
			return DataPortal.Create<ContactEntity>(new SingleCriteria<ContactEntity, Guid>(newContactId));
		}

		/// <summary>
		/// Gets an existing Contact object
		/// </summary>
		/// <param name="id">The Contact Id</param>
		/// <returns>An existing Contact Business object</returns>
		public static ContactEntity GetContact(Guid id)
		{
			// Routes to DataPortal_Fetch, which throws RecordNotFoundException when the stored
			// procedure returns no contact row for this id.
			return DataPortal.Fetch<ContactEntity>(new SingleCriteria<ContactEntity, Guid>(id));
		}

        /// <summary>
        /// Deletes an existing Contact object
        /// </summary>
        /// <param name="id">The Contact object to delete</param>
        public static void DeleteContact(Guid id)
        {
            // Routes to DataPortal_Delete with only the id. That method runs on an instance whose
            // other fields are not loaded, and it sets only UpdatedBy before calling the
            // procedures.
            DataPortal.Delete<ContactEntity>(new SingleCriteria<ContactEntity, Guid>(id));
        }

        /// <summary>
        /// Checks to see if the contact exists in the database
        /// </summary>
        /// <param name="contactId"></param>
        /// <returns></returns>
        public static bool ContactExists(Guid contactId)
        {
            // Runs the command in the current process by calling DataPortal_Execute directly
            // rather than through DataPortal. Found stays false when no undeleted row matches.
            CheckCommand cmd = new CheckCommand("CONTACT_EXISTS", contactId);
            cmd.DataPortal_Execute();
            return cmd.Found;
        }

        /// <summary>
        /// Checks to see if the contact may be deleted
        /// </summary>
        /// <param name="contactId"></param>
        /// <returns>True if the contact may be deleted, otherwise False</returns>
        private static bool DeleteAllowed(Guid contactId)
        {
            // Found is true only when IsContactDeleteAllowed returns exactly 1 in its @Answer
            // output. Fetch calls this once for each contact it loads.
            CheckCommand cmd = new CheckCommand("CAN_DELETE", contactId);
            cmd.DataPortal_Execute();
            return cmd.Found;
        }
        #endregion //Factory Methods

        #region Factory Methods - Object Creation

        /// <summary>
        /// Creates a new Contact object based on an associated Customer object
        /// </summary>
        /// <param name="newContactId">The id to use for the ContactObject</param>
        /// <param name="customerId">The id of the customer entity used to copy data from</param>
        /// <returns>ContactEntity Business object</returns>
        public static ContactEntity CreateFromCustomer(Guid newContactId, Guid customerId)
        {
            // The distinct criteria type makes DataPortal pick the CriteriaCreateFromCustomer
            // overload, which loads the customer before copying its addresses.
            return DataPortal.Create<ContactEntity>(new CriteriaCreateFromCustomer(newContactId, customerId));
        }

        #endregion //Factory Objects - Object Creation

        #region Methods

        /// <summary>
        /// Adds a MyContact dependant object to the Contact.  If the MyContact already
        /// exists, nothing is added to the object.
        /// </summary>
        public void InsertMyContact()
        {
            // Guarded so that a second call keeps the existing MyContact instead of replacing it
            // with a new one.
            if (!HasMyContact)
            {
                // The new child receives this contact as its argument. Setting the property
                // afterwards goes through SetProperty, so the parent is marked dirty.
                MyContactEntity myResource = MyContactEntity.NewMyContact(this);
                this.MyContact = myResource;
            }
        }

        /// <summary>
        /// Deletes the MyContact dependent object
        /// </summary>
        public void DeleteMyContact()
        {
            // Only marks the child as deleted. The row is removed later, when a save calls
            // FieldManager.UpdateChildren, and until then the property keeps the marked object.
            if (HasMyContact)
            {
                ((Csla.Core.IEditableBusinessObject)this.MyContact).DeleteChild();
            }
        }

        /// <summary>
        /// Adds a GuestAccess dependant object to the Contact.  If the GuestAccess already
        /// exists, nothing is added to the object.
        /// </summary>
        /// <param name="sponsorId">Sponsor Id</param>
        public void InsertGuestAccess(Guid sponsorId)
        {
            // CustomerId and ContactId are read with ReadProperty and passed to NewGuestAccess as
            // they are, together with the sponsor, so both should be loaded before this call.
            if (!HasGuestAccess)
            {
                GuestAccessEntity guestResource = GuestAccessEntity.NewGuestAccess(this.ReadProperty(CustomerIdProperty).Id, this.ReadProperty(ContactIdProperty), sponsorId);
                this.GuestAccess = guestResource;
            }
        }

        /// <summary>
        /// Deletes the GuestAccess dependent object
        /// </summary>
        public void DeleteGuestAccess()
        {
            if (HasGuestAccess)
            {
                ((Csla.Core.IEditableBusinessObject)this.GuestAccess).DeleteChild();
                // Clears the guest-user list at once. GuestAccess itself stays in the property,
                // marked for deletion, so HasGuestAccess still returns true afterwards.
                this.GuestAccessUsers.Clear();
            }
        }
        #endregion //Methods

        #region Factory Methods - Command Objects

        /// <summary>
        /// Runs DataPortal_Create(ResetPasswordCriteria), which only writes the ForgotPassword row.
        /// The object returned has no contact fields loaded.
        /// </summary>
        public static ContactEntity ResetPassword(Guid contactId, string password, Guid tokenId)
        {
            return DataPortal.Create<ContactEntity>(new ResetPasswordCriteria(contactId, password, tokenId));
        }

        /// <summary>
        /// Runs the UpdatePasswordCriteria overload. It writes the given string to
        /// Contact.WebPassword exactly as passed, with no encryption step on this path.
        /// </summary>
        public static ContactEntity UpdatePassword(Guid contactId, string password)
        {
            return DataPortal.Create<ContactEntity>(new UpdatePasswordCriteria(contactId, password));
        }

        /// <summary>
        /// Runs the SetForgotPasswordCriteria overload, which sets Contact.ResetPwd for one contact
        /// to the given value.
        /// </summary>
        public static ContactEntity SetForgotPassword(Guid contactId, bool value)
        {
            return DataPortal.Create<ContactEntity>(new SetForgotPasswordCriteria(contactId, value));
        }
        #endregion

        #region DataPortal Methods

        /// <summary>
        /// Initializes reference type properties to sub-objects that expect to always be
        /// present
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            //Re-initialize Type-safe DataFields to prevent lost references
            this.InitializeIdentityFields();
        }
       
        /// <summary>
        /// Initializes Child Lists
        /// </summary>
        protected void InitializeLists()
        {
            // Every create and fetch path starts with empty lists, so GuestAccessUsers.Clear in
            // DeleteGuestAccess always finds a list on a new contact. DataPortal_Fetch later
            // replaces both lists with database rows.
            LoadProperty<GuestAccessUserEntityList>(GuestAccessUsersProperty, GuestAccessUserEntityList.NewList());
            LoadProperty<ContactAvailableToEntityList>(ContactAvailableToEntitiesProperty, ContactAvailableToEntityList.NewList());
        }

        /// <summary>
        /// Creates a new Contact object
        /// </summary>
        /// <param name="criteria">A ContactEntity object of criteria</param>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<ContactEntity,Guid> criteria)
        {
            //Initialize reference-type properties, and lists
            InitializeReferenceTypeProperties();
            // [RunLocal] lets CSLA run this overload on the calling side without a server trip,
            // which works because nothing here touches the database. The reference fields and
            // lists are set up before the loads below, so those loads write over the initialized
            // values and not the other way round.
            InitializeLists();

            //Load defaults
            LoadProperty<Guid>(ContactIdProperty, criteria.Value);
			// A new contact is marked as created by the current user and as available to all,
			// until the user changes it.
			LoadProperty(IsCreatorProperty, true);
			LoadProperty(AvailableToAllProperty, true);
            // tracking
            SetupPropertyTracking();

            //Load default rule set, and call ValidationRules.CheckRules()
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Creates a new Business Contact object from Parent Customer object
        /// </summary>
        /// <param name="criteria">A CustomerEntity object of criteria</param>
        protected void DataPortal_Create(CriteriaCreateFromCustomer criteria)
        {
            //Initialize reference-type properties, and lists
            InitializeReferenceTypeProperties();
            // Unlike the plain create, this overload has no RunLocal attribute, and it reads the
            // customer from the database before loading anything.
            InitializeLists();

            // GetCustomer loads the full customer entity. Any exception it throws passes out of
            // this create uncaught, before any contact field is set.
            var cusomerObject = Customer.CustomerEntity.GetCustomer(criteria.CustomerId);

            LoadProperty(ContactIdProperty, criteria.NewContactId);
            // The customer's Name becomes the display text of the CustomerId field, so the contact
            // carries both the key and the name without another lookup.
            LoadProperty(CustomerIdProperty, new IdentityField<Guid>(criteria.CustomerId, cusomerObject.Name));
            // Customer Business1 maps to the contact's Business address, Business2 to Home and
            // Business3 to Other. The city, province, country, postal and work-location loads
            // below follow the same mapping.
            LoadProperty(BusinessAddressProperty, cusomerObject.Business1Address);
            LoadProperty(BusinessAddressLine2Property, cusomerObject.Business1AddressLine2);
            LoadProperty(BusinessAddressLine3Property, cusomerObject.Business1AddressLine3);
            LoadProperty(HomeAddressProperty, cusomerObject.Business2Address);
            LoadProperty(HomeAddressLine2Property, cusomerObject.Business2AddressLine2);
            LoadProperty(HomeAddressLine3Property, cusomerObject.Business2AddressLine3);
            LoadProperty(OtherAddressProperty, cusomerObject.Business3Address);
            LoadProperty(OtherAddressLine2Property, cusomerObject.Business3AddressLine2);
            LoadProperty(OtherAddressLine3Property, cusomerObject.Business3AddressLine3);
            LoadProperty(BusinessCityProperty, cusomerObject.Business1City);
            LoadProperty(HomeCityProperty, cusomerObject.Business2City);
            LoadProperty(OtherCityProperty, cusomerObject.Business3City);
            LoadProperty(BusinessProvinceProperty, cusomerObject.Business1Province);
            LoadProperty(HomeProvinceProperty, cusomerObject.Business2Province);
            LoadProperty(OtherProvinceProperty, cusomerObject.Business3Province);
            LoadProperty(BusinessCountryProperty, cusomerObject.Business1Country);
            LoadProperty(HomeCountryProperty, cusomerObject.Business2Country);
            LoadProperty(OtherCountryProperty, cusomerObject.Business3Country);
            LoadProperty(BusinessPostalProperty, cusomerObject.Business1Postal);
            LoadProperty(HomePostalProperty, cusomerObject.Business2Postal);
            LoadProperty(OtherPostalProperty, cusomerObject.Business3Postal);
            // The work-location fields go through Clone and are cast back to IdentityField<Guid>
            // before loading. The province and country fields above are loaded as the customer
            // returns them.
            LoadProperty(BusinessWorkLocationGroupIdProperty, (IdentityField<Guid>)cusomerObject.Business1WorkLocationGroupId.Clone());
            LoadProperty(BusinessWorkLocationIdProperty, (IdentityField<Guid>)cusomerObject.Business1WorkLocationId.Clone());
            LoadProperty(HomeWorkLocationGroupIdProperty, (IdentityField<Guid>)cusomerObject.Business2WorkLocationGroupId.Clone());
            LoadProperty(HomeWorkLocationIdProperty, (IdentityField<Guid>)cusomerObject.Business2WorkLocationId.Clone());
            LoadProperty(OtherWorkLocationGroupIdProperty, (IdentityField<Guid>)cusomerObject.Business3WorkLocationGroupId.Clone());
            LoadProperty(OtherWorkLocationIdProperty, (IdentityField<Guid>)cusomerObject.Business3WorkLocationId.Clone());
            // Same defaults as the plain create overload, followed by the same tracking reset and
            // full rule check.
            LoadProperty(IsCreatorProperty, true);
			LoadProperty(AvailableToAllProperty, true);
            // tracking
            SetupPropertyTracking();

            //Load default rule set, and call ValidationRules.CheckRules()
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Create(ResetPasswordCriteria criteria)
        {
            var db = CPUtilities.CreateDatabase();
            // The DELETE runs first, so this path leaves at most one ForgotPassword row per
            // contact. Both statements are sent in one batch on one command.
            string sqlQuery = @"DELETE ForgotPassword WHERE Id = @ContactId; 
                          INSERT INTO ForgotPassword(TokenId, Id, TemporaryWebPassword, ExpiresOn) VALUES (@TokenId, @ContactId, @TemporaryWebPassword, @ExpiresOn)";
            // Opens its own connection with no transaction. The using blocks dispose the command
            // and the connection even if ExecuteNonQuery throws.
            using (System.Data.SqlClient.SqlConnection con = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                con.Open();
                using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery))
                {
                    cmd.Connection = con;

                    db.AddInParameter(cmd, "@TokenId", DbType.Guid, criteria.TokenId);
                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, criteria.ContactId);
                    db.AddInParameter(cmd, "@TemporaryWebPassword", DbType.String, criteria.Password);
                    // The expiry is one day after the web server's local clock, not the database
                    // clock used by GetDate() elsewhere. A call at 10:00 sets an expiry of 10:00
                    // on the following day.
                    db.AddInParameter(cmd, "@ExpiresOn", DbType.DateTime, DateTime.Now.AddDays(1));
                    cmd.ExecuteNonQuery();
                }
                con.Close();
            }
        }

        protected void DataPortal_Create(UpdatePasswordCriteria criteria)
        {
            var db = CPUtilities.CreateDatabase();
            // Sets WebPassword on the matching row. If no row matches, the statement affects
            // nothing and no error is raised here.
            string sqlQuery = @"UPDATE Contact SET WebPassword = @WebPassword WHERE ContactId = @ContactId";
            using (System.Data.SqlClient.SqlConnection con = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                con.Open();
                using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery))
                {
                    cmd.Connection = con;

                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, criteria.ContactId);
                    db.AddInParameter(cmd, "@WebPassword", DbType.String, criteria.Password);
                    cmd.ExecuteNonQuery();
                }
                con.Close();
            }
        }

        protected void DataPortal_Create(SetForgotPasswordCriteria criteria)
        {
            var db = CPUtilities.CreateDatabase();
            // Sets the ResetPwd flag on the matching row, using the same connection and command
            // pattern as the password update.
            string sqlQuery = @"UPDATE Contact SET ResetPwd = @ResetPwd WHERE ContactId = @ContactId";
            using (System.Data.SqlClient.SqlConnection con = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                con.Open();
                using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlQuery))
                {
                    cmd.Connection = con;

                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, criteria.ContactId);
                    // The flag is sent as a Boolean parameter, so the stored value is exactly the
                    // value handed to SetForgotPassword.
                    db.AddInParameter(cmd, "@ResetPwd", DbType.Boolean, criteria.Value);
                    cmd.ExecuteNonQuery();
                }
                con.Close();
            }
        }
        /// <summary>
        /// Loads a Contact object
        /// </summary>
        /// <param name="criteria">Id of the object to load</param>
        protected void DataPortal_Fetch(SingleCriteria<ContactEntity,Guid> criteria)
        {
            //Initialize reference types and lists
            InitializeReferenceTypeProperties();
            // As in the create paths, the reference fields and empty lists are set up before the
            // reader loads the stored values over them.
            InitializeLists();

            var db = CPUtilities.CreateDatabase();
            // Stored procedure that returns the contact and its related rows as five result sets
            // in one call.
            string sqlProcedure = "daContactEdit_GetPK";

            using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, sqlProcedure))
            {
                db.AddInParameter(cmd, "@ContactId", DbType.Guid, criteria.Value);
                // The logged-in user and the language are taken from GlobalContext as strings. A
                // missing entry makes ToString throw, and a user value that is not a Guid makes
                // the Guid constructor throw, before any query runs.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());

                // The procedure must return its result sets in this order: the contact row, the
                // available-to entities, the MyContact row, the GuestAccess row, then the guest
                // access users. Each NextResult below moves to the next set.
                using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    //Get (first) record
                    if (reader.Read())
                    {
                        // Only the first row of the first result set is read. NextResult skips any
                        // further rows in that set.
                        Fetch(reader);
                    }
                    else
                    {
                        //Error record not found
                        throw new RecordNotFoundException();
                    }

                    //Read available to entities
                    reader.NextResult();
                    // Reads CustomerId and ContactId from the properties Fetch has just loaded, so
                    // this call must stay after Fetch.
                    LoadProperty(ContactAvailableToEntitiesProperty, ContactAvailableToEntityList.GetContactAvailableToEntityList(reader, this.CustomerId.Id, this.ContactId));

                    //Fetch Contact As A Resource
                    reader.NextResult();
                    // MyContact stays null when this result set is empty, and HasMyContact reports
                    // false in that case.
                    if (reader.Read())
                    {
                        this.LoadProperty(ContactEntity.MyContactProperty, MyContactEntity.GetItem(reader));
                    }

                    //Fetch GuestAccess
                    reader.NextResult();
                    // Likewise, GuestAccess stays null when its result set has no row, which makes
                    // HasGuestAccess false and drives the password branches in the save methods.
                    if (reader.Read())
                    {
                        this.LoadProperty(ContactEntity.GuestAccessProperty, GuestAccessEntity.GetItem(reader));
                    }

                    //Fetch GuestAccessUsers
                    reader.NextResult();
                    // Replaces the empty list that InitializeLists created with the rows of the
                    // last result set.
                    LoadProperty(GuestAccessUsersProperty, GuestAccessUserEntityList.GetGuestAccessUserEntityList(reader));

                }

            }
            //tracking
            SetupPropertyTracking();

            //Load default rule set, and call ValidationRules.CheckRules()
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies one reader row into the properties through LoadProperty, so no rules run and
        /// nothing is marked dirty here. DataPortal_Fetch runs the full rule check afterwards.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // Load the properties
            this.LoadProperty(ContactEntity.ContactIdProperty, reader.GetGuid("ContactId"));
            // CustomerId is built from four columns: the key plus three name variants used as
            // display text.
            this.LoadProperty(ContactEntity.CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AlternateName", "FullName"));
            this.LoadProperty(ContactEntity.PrefixProperty, reader.GetString("Prefix"));
            this.LoadProperty(ContactEntity.FirstNameProperty, reader.GetString("FirstName"));
            this.LoadProperty(ContactEntity.MiddleNameProperty, reader.GetString("MiddleName"));
            this.LoadProperty(ContactEntity.LastNameProperty, reader.GetString("LastName"));
            this.LoadProperty(ContactEntity.SuffixProperty, reader.GetString("Suffix"));
            // GetNullableIdentityField is used for every field typed IdentityField<Guid?>, which
            // covers the contact type, the three codes and UpdatedBy.
            this.LoadProperty(ContactEntity.ContactTypeProperty, reader.GetNullableIdentityField("ContactType", "ContactTypeName"));
            this.LoadProperty(ContactEntity.DescriptionProperty, reader.GetString("Description"));
            this.LoadProperty(ContactEntity.TitleProperty, reader.GetString("Title"));
            this.LoadProperty(ContactEntity.DepartmentProperty, reader.GetString("Department"));
            this.LoadProperty(ContactEntity.OfficeProperty, reader.GetString("Office"));
            this.LoadProperty(ContactEntity.ProfessionProperty, reader.GetString("Profession"));
            this.LoadProperty(ContactEntity.ManagerNameProperty, reader.GetString("ManagerName"));
            this.LoadProperty(ContactEntity.AssistantNameProperty, reader.GetString("AssistantName"));
            this.LoadProperty(ContactEntity.NickNameProperty, reader.GetString("NickName"));
            this.LoadProperty(ContactEntity.SpouseNameProperty, reader.GetString("SpouseName"));
            this.LoadProperty(ContactEntity.BirthdayProperty, reader.GetSmartDate("Birthday"));
            this.LoadProperty(ContactEntity.AnniversaryProperty, reader.GetSmartDate("Anniversary"));
            this.LoadProperty(ContactEntity.BusinessAddressProperty, reader.GetString("BusinessAddress"));
            this.LoadProperty(ContactEntity.BusinessCityProperty, reader.GetString("BusinessCity"));
            this.LoadProperty(ContactEntity.BusinessProvinceProperty, reader.GetIdentityField("BusinessProvince", "BusinessProvinceName", "BusinessProvinceAbbr"));
            // The country fields use GetCodeField because their key is a string code rather than a
            // Guid.
            this.LoadProperty(ContactEntity.BusinessCountryProperty,  reader.GetCodeField("BusinessCountry", "BusinessCountryName"));
            this.LoadProperty(ContactEntity.BusinessPostalProperty, reader.GetString("BusinessPostal"));
            this.LoadProperty(ContactEntity.HomeAddressProperty, reader.GetString("HomeAddress"));
            this.LoadProperty(ContactEntity.HomeCityProperty, reader.GetString("HomeCity"));
            this.LoadProperty(ContactEntity.HomeProvinceProperty, reader.GetIdentityField("HomeProvince", "HomeProvinceName", "HomeProvinceAbbr"));
            this.LoadProperty(ContactEntity.HomeCountryProperty, reader.GetCodeField("HomeCountry", "HomeCountryName"));
            this.LoadProperty(ContactEntity.HomePostalProperty, reader.GetString("HomePostal"));
            this.LoadProperty(ContactEntity.OtherAddressProperty, reader.GetString("OtherAddress"));
            this.LoadProperty(ContactEntity.OtherCityProperty, reader.GetString("OtherCity"));
            this.LoadProperty(ContactEntity.OtherProvinceProperty, reader.GetIdentityField("OtherProvince", "OtherProvinceName", "OtherProvinceAbbr"));
            this.LoadProperty(ContactEntity.OtherCountryProperty, reader.GetCodeField("OtherCountry", "OtherCountryName"));
            this.LoadProperty(ContactEntity.OtherPostalProperty, reader.GetString("OtherPostal"));
            this.LoadProperty(ContactEntity.AssistantPhoneProperty, reader.GetString("AssistantPhone"));
            this.LoadProperty(ContactEntity.BusinessPhoneProperty, reader.GetString("BusinessPhone"));
            this.LoadProperty(ContactEntity.BusinessPhone2Property, reader.GetString("BusinessPhone2"));
            this.LoadProperty(ContactEntity.BusinessFaxProperty, reader.GetString("BusinessFax"));
            this.LoadProperty(ContactEntity.CarPhoneProperty, reader.GetString("CarPhone"));
            this.LoadProperty(ContactEntity.HomePhoneProperty, reader.GetString("HomePhone"));
            this.LoadProperty(ContactEntity.HomePhone2Property, reader.GetString("HomePhone2"));
            this.LoadProperty(ContactEntity.HomeFaxProperty, reader.GetString("HomeFax"));
            this.LoadProperty(ContactEntity.ManagerPhoneProperty, reader.GetString("ManagerPhone"));
            this.LoadProperty(ContactEntity.MobilePhoneProperty, reader.GetString("MobilePhone"));
            this.LoadProperty(ContactEntity.OtherPhoneProperty, reader.GetString("OtherPhone"));
            this.LoadProperty(ContactEntity.OtherFaxProperty, reader.GetString("OtherFax"));
            this.LoadProperty(ContactEntity.PagerProperty, reader.GetString("Pager"));
            this.LoadProperty(ContactEntity.PrimaryPhoneProperty, reader.GetString("PrimaryPhone"));
            this.LoadProperty(ContactEntity.Email1Property, reader.GetString("Email1"));
            this.LoadProperty(ContactEntity.Email2Property, reader.GetString("Email2"));
            this.LoadProperty(ContactEntity.Email3Property, reader.GetString("Email3"));
            this.LoadProperty(ContactEntity.WebAddressProperty, reader.GetString("WebAddress"));
            // WebPassword is loaded as stored, so a generated password stays in its encrypted form
            // while in memory.
            this.LoadProperty(ContactEntity.WebPasswordProperty, reader.GetString("WebPassword"));
            this.LoadProperty(ContactEntity.ContactText1Property, reader.GetString("ContactText1"));
            this.LoadProperty(ContactEntity.ContactText2Property, reader.GetString("ContactText2"));
            this.LoadProperty(ContactEntity.ContactText3Property, reader.GetString("ContactText3"));
            this.LoadProperty(ContactEntity.UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            this.LoadProperty(ContactEntity.ContactCode1Property, reader.GetNullableIdentityField("ContactCode1", "ContactCodeDescription1"));
            this.LoadProperty(ContactEntity.ContactCode2Property, reader.GetNullableIdentityField("ContactCode2", "ContactCodeDescription2"));
            this.LoadProperty(ContactEntity.ContactCode3Property, reader.GetNullableIdentityField("ContactCode3", "ContactCodeDescription3"));
            this.LoadProperty(ContactEntity.AvailableToAllProperty, reader.GetBoolean("AvailableToAll"));
            this.LoadProperty(ContactEntity.CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // CreatedBy reads three columns: the key, a name and an alternate name.
            this.LoadProperty(ContactEntity.CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            this.LoadProperty(ContactEntity.UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            this.LoadProperty(ContactEntity.UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            this.LoadProperty(ContactEntity.DeletedProperty, reader.GetBoolean("Deleted"));
            this.LoadProperty(ContactEntity.ReferenceProperty, reader.GetBoolean("Reference"));
            this.LoadProperty(ContactEntity.BusinessAddressLine2Property, reader.GetString("BusinessAddressLine2"));
            this.LoadProperty(ContactEntity.BusinessAddressLine3Property, reader.GetString("BusinessAddressLine3"));
            this.LoadProperty(ContactEntity.HomeAddressLine2Property, reader.GetString("HomeAddressLine2"));
            this.LoadProperty(ContactEntity.HomeAddressLine3Property, reader.GetString("HomeAddressLine3"));
            this.LoadProperty(ContactEntity.OtherAddressLine2Property, reader.GetString("OtherAddressLine2"));
            this.LoadProperty(ContactEntity.OtherAddressLine3Property, reader.GetString("OtherAddressLine3"));
            // The column is read as Int16 to match the short Lcid property.
            this.LoadProperty(ContactEntity.LcidProperty, reader.GetInt16("Lcid"));
            this.LoadProperty(ContactEntity.BusinessWorkLocationGroupIdProperty, reader.GetIdentityField("BusinessWorkLocationGroupId", "BusinessWorkLocationGroupName"));
            this.LoadProperty(ContactEntity.BusinessWorkLocationIdProperty, reader.GetIdentityField("BusinessWorkLocationId", "BusinessWorkLocationName"));
            this.LoadProperty(ContactEntity.HomeWorkLocationGroupIdProperty, reader.GetIdentityField("HomeWorkLocationGroupId", "HomeWorkLocationGroupName"));
            this.LoadProperty(ContactEntity.HomeWorkLocationIdProperty, reader.GetIdentityField("HomeWorkLocationId", "HomeWorkLocationName"));
            this.LoadProperty(ContactEntity.OtherWorkLocationGroupIdProperty, reader.GetIdentityField("OtherWorkLocationGroupId", "OtherWorkLocationGroupName"));
            this.LoadProperty(ContactEntity.OtherWorkLocationIdProperty, reader.GetIdentityField("OtherWorkLocationId", "OtherWorkLocationName"));
            this.LoadProperty(NameProperty, reader.GetString("Name"));
            //Additional properties
            this.LoadProperty(IsDeleteAllowedProperty, DeleteAllowed(reader.GetGuid("ContactId")));
            // IsDeleteAllowed, loaded just above, runs a separate CAN_DELETE call while this
            // reader is still open, once per fetched contact. IsCreator then compares the loaded
            // CreatedBy key with the logged-in user, so it depends on the CreatedBy load above
            // running first.
            this.LoadProperty(ContactEntity.IsCreatorProperty, this.ReadProperty(CreatedByProperty).Id.Equals(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
        }

        /// <summary>
        /// Inserts a Contact
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Both audit users are set to the logged-in user before the password step and the SQL,
            // so the @CreatedBy and @UpdatedBy parameters below pick them up.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), true));
            // if has guest access and webpassword is missing, generate a new one and encrypt it
            if (this.HasGuestAccess && string.IsNullOrEmpty(this.ReadProperty(WebPasswordProperty)))
            {
                // A four-character value from CreatePassword is encrypted with a key generated
                // from the contact id. The id is upper-cased and passed through
                // Utility.AppendBracesToId first, so the key depends on this contact's id.
                string password = CreatePassword();
                Crypto crypto = new Crypto();
                crypto.GenerateKey(Utility.AppendBracesToId(this.ReadProperty(ContactIdProperty).ToString().ToUpper()));
                password = crypto.Encrypt(password);
                // The encrypted string replaces the empty field and is the value the @WebPassword
                // parameter sends.
                this.LoadProperty(WebPasswordProperty, password);
            }
            
            // The INSERT text lists every column and its parameter in matching positions. The
            // parameters are bound by name below, so the order of the AddInParameter calls does
            // not have to follow the column list.
            var db = CPUtilities.CreateDatabase();
            var query = new StringBuilder(1024);

            query.Append("INSERT INTO   dbo.Contact (");
            query.Append("             ContactId "); //1
            query.Append("            ,CustomerId ");
            query.Append("            ,Prefix ");
            query.Append("            ,FirstName ");
            query.Append("            ,MiddleName ");
            query.Append("            ,LastName ");
            query.Append("            ,Suffix ");
            query.Append("            ,ContactType ");
            query.Append("            ,Description ");
            query.Append("            ,Title ");
            query.Append("            ,Department ");
            query.Append("            ,Office ");
            query.Append("            ,Profession ");
            query.Append("            ,ManagerName ");
            query.Append("            ,AssistantName ");
            query.Append("            ,NickName ");
            query.Append("            ,SpouseName ");
            query.Append("            ,Birthday ");
            query.Append("            ,Anniversary ");
            query.Append("            ,BusinessAddress ");
            query.Append("            ,BusinessCity ");
            query.Append("            ,BusinessProvince ");
            query.Append("            ,BusinessCountry ");
            query.Append("            ,BusinessPostal ");
            query.Append("            ,HomeAddress ");
            query.Append("            ,HomeCity ");
            query.Append("            ,HomeProvince ");
            query.Append("            ,HomeCountry ");
            query.Append("            ,HomePostal ");
            query.Append("            ,OtherAddress ");
            query.Append("            ,OtherCity ");
            query.Append("            ,OtherProvince ");
            query.Append("            ,OtherCountry ");
            query.Append("            ,OtherPostal ");
            query.Append("            ,AssistantPhone ");
            query.Append("            ,BusinessPhone ");
            query.Append("            ,BusinessPhone2 ");
            query.Append("            ,BusinessFax ");
            query.Append("            ,CarPhone ");
            query.Append("            ,HomePhone ");
            query.Append("            ,HomePhone2 ");
            query.Append("            ,HomeFax ");
            query.Append("            ,ManagerPhone ");
            query.Append("            ,MobilePhone ");
            query.Append("            ,OtherPhone ");
            query.Append("            ,OtherFax ");
            query.Append("            ,Pager ");
            query.Append("            ,PrimaryPhone ");
            query.Append("            ,Email1 ");
            query.Append("            ,Email2 ");
            query.Append("            ,Email3 ");
            query.Append("            ,WebAddress ");
            query.Append("            ,WebPassword ");
            query.Append("            ,ContactText1 ");
            query.Append("            ,ContactText2 ");
            query.Append("            ,ContactText3 ");
            query.Append("            ,ContactCode1 ");
            query.Append("            ,ContactCode2 ");
            query.Append("            ,ContactCode3 ");
            query.Append("            ,AvailableToAll ");
            query.Append("            ,CreatedOn ");
            query.Append("            ,CreatedBy ");
            query.Append("            ,UpdatedOn ");
            query.Append("            ,UpdatedBy ");
            query.Append("            ,Deleted ");
            query.Append("            ,Reference ");
            query.Append("            ,BusinessAddressLine2 ");
            query.Append("            ,BusinessAddressLine3 ");
            query.Append("            ,HomeAddressLine2 ");
            query.Append("            ,HomeAddressLine3 ");
            query.Append("            ,OtherAddressLine2 ");
            query.Append("            ,OtherAddressLine3 ");
            query.Append("            ,LCID ");
            query.Append("            ,BusinessWorkLocationGroupId ");
            query.Append("            ,BusinessWorkLocationId ");
            query.Append("            ,HomeWorkLocationGroupId ");
            query.Append("            ,HomeWorkLocationId ");
            query.Append("            ,OtherWorkLocationGroupId ");
            query.Append("            ,OtherWorkLocationId ");
            query.Append("            ,Name ");
            query.Append(") VALUES (");
            query.Append("             @ContactId "); //1
            query.Append("            ,@CustomerId ");
            query.Append("            ,@Prefix ");
            query.Append("            ,@FirstName ");
            query.Append("            ,@MiddleName ");
            query.Append("            ,@LastName ");
            query.Append("            ,@Suffix ");
            query.Append("            ,@ContactType ");
            query.Append("            ,@Description ");
            query.Append("            ,@Title ");
            query.Append("            ,@Department ");
            query.Append("            ,@Office ");
            query.Append("            ,@Profession ");
            query.Append("            ,@ManagerName ");
            query.Append("            ,@AssistantName ");
            query.Append("            ,@NickName ");
            query.Append("            ,@SpouseName ");
            query.Append("            ,@Birthday ");
            query.Append("            ,@Anniversary ");
            query.Append("            ,@BusinessAddress ");
            query.Append("            ,@BusinessCity ");
            query.Append("            ,@BusinessProvince ");
            query.Append("            ,@BusinessCountry ");
            query.Append("            ,@BusinessPostal ");
            query.Append("            ,@HomeAddress ");
            query.Append("            ,@HomeCity ");
            query.Append("            ,@HomeProvince ");
            query.Append("            ,@HomeCountry ");
            query.Append("            ,@HomePostal ");
            query.Append("            ,@OtherAddress ");
            query.Append("            ,@OtherCity ");
            query.Append("            ,@OtherProvince ");
            query.Append("            ,@OtherCountry ");
            query.Append("            ,@OtherPostal ");
            query.Append("            ,@AssistantPhone ");
            query.Append("            ,@BusinessPhone ");
            query.Append("            ,@BusinessPhone2 ");
            query.Append("            ,@BusinessFax ");
            query.Append("            ,@CarPhone ");
            query.Append("            ,@HomePhone ");
            query.Append("            ,@HomePhone2 ");
            query.Append("            ,@HomeFax ");
            query.Append("            ,@ManagerPhone ");
            query.Append("            ,@MobilePhone ");
            query.Append("            ,@OtherPhone ");
            query.Append("            ,@OtherFax ");
            query.Append("            ,@Pager ");
            query.Append("            ,@PrimaryPhone ");
            query.Append("            ,@Email1 ");
            query.Append("            ,@Email2 ");
            query.Append("            ,@Email3 ");
            query.Append("            ,@WebAddress ");
            query.Append("            ,@WebPassword ");
            query.Append("            ,@ContactText1 ");
            query.Append("            ,@ContactText2 ");
            query.Append("            ,@ContactText3 ");
            query.Append("            ,@ContactCode1 ");
            query.Append("            ,@ContactCode2 ");
            query.Append("            ,@ContactCode3 ");
            query.Append("            ,@AvailableToAll ");
            // CreatedOn and UpdatedOn both come from the database clock at insert time, not from
            // the in-memory SmartDate values.
            query.Append("            ,GetDate() ");
            query.Append("            ,@CreatedBy ");
            query.Append("            ,GetDate() ");
            query.Append("            ,@UpdatedBy ");
            query.Append("            ,@Deleted ");
            query.Append("            ,@Reference ");
            query.Append("            ,@BusinessAddressLine2 ");
            query.Append("            ,@BusinessAddressLine3 ");
            query.Append("            ,@HomeAddressLine2 ");
            query.Append("            ,@HomeAddressLine3 ");
            query.Append("            ,@OtherAddressLine2 ");
            query.Append("            ,@OtherAddressLine3 ");
            query.Append("            ,@LCID ");
            query.Append("            ,@BusinessWorkLocationGroupId ");
            query.Append("            ,@BusinessWorkLocationId ");
            query.Append("            ,@HomeWorkLocationGroupId ");
            query.Append("            ,@HomeWorkLocationId ");
            query.Append("            ,@OtherWorkLocationGroupId ");
            query.Append("            ,@OtherWorkLocationId ");
            query.Append("            ,@Name ");
            query.Append(")");

            using (System.Data.SqlClient.SqlConnection con = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                con.Open();
                // The row insert, the history item and every child save share this one
                // transaction, so a failure in any of them rolls back all of them.
                DbTransaction trans = con.BeginTransaction();

                try
                {
                    using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                    {
                        cmd.Connection = con;
                        // The command is created apart from the connection, so it must be tied to
                        // the transaction explicitly or SqlClient rejects it on a connection with
                        // an open transaction.
                        cmd.Transaction = trans;

                        db.AddInParameter(cmd, "@ContactId", DbType.Guid, this.ReadProperty(ContactIdProperty));
                        db.AddInParameter(cmd, "@Prefix", DbType.String, this.ReadProperty(PrefixProperty));
                        db.AddInParameter(cmd, "@FirstName", DbType.String, this.ReadProperty(FirstNameProperty));
                        db.AddInParameter(cmd, "@MiddleName", DbType.String, this.ReadProperty(MiddleNameProperty));
                        db.AddInParameter(cmd, "@LastName", DbType.String, this.ReadProperty(LastNameProperty));
                        db.AddInParameter(cmd, "@Suffix", DbType.String, this.ReadProperty(SuffixProperty));
                        // IdentityField and SmartDate values are sent through DBValue, while plain
                        // strings, bools and the short are sent as read.
                        db.AddInParameter(cmd, "@ContactType", DbType.Guid, this.ReadProperty(ContactTypeProperty).DBValue);
                        db.AddInParameter(cmd, "@Description", DbType.String, this.ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@Title", DbType.String, this.ReadProperty(TitleProperty));
                        db.AddInParameter(cmd, "@Department", DbType.String, this.ReadProperty(DepartmentProperty));
                        db.AddInParameter(cmd, "@Office", DbType.String, this.ReadProperty(OfficeProperty));
                        db.AddInParameter(cmd, "@Profession", DbType.String, this.ReadProperty(ProfessionProperty));
                        db.AddInParameter(cmd, "@ManagerName", DbType.String, this.ReadProperty(ManagerNameProperty));
                        db.AddInParameter(cmd, "@AssistantName", DbType.String, this.ReadProperty(AssistantNameProperty));
                        db.AddInParameter(cmd, "@NickName", DbType.String, this.ReadProperty(NickNameProperty));
                        db.AddInParameter(cmd, "@SpouseName", DbType.String, this.ReadProperty(SpouseNameProperty));
                        db.AddInParameter(cmd, "@Birthday", DbType.DateTime, this.ReadProperty(BirthdayProperty).DBValue);
                        db.AddInParameter(cmd, "@Anniversary", DbType.DateTime, this.ReadProperty(AnniversaryProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessAddress", DbType.String, this.ReadProperty(BusinessAddressProperty));
                        db.AddInParameter(cmd, "@BusinessCity", DbType.String, this.ReadProperty(BusinessCityProperty));
                        db.AddInParameter(cmd, "@BusinessProvince", DbType.Guid, this.ReadProperty(BusinessProvinceProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessCountry", DbType.AnsiString, this.ReadProperty(BusinessCountryProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessPostal", DbType.String, this.ReadProperty(BusinessPostalProperty));
                        db.AddInParameter(cmd, "@HomeAddress", DbType.String, this.ReadProperty(HomeAddressProperty));
                        db.AddInParameter(cmd, "@HomeCity", DbType.String, this.ReadProperty(HomeCityProperty));
                        db.AddInParameter(cmd, "@HomeProvince", DbType.Guid, this.ReadProperty(HomeProvinceProperty).DBValue);
                        db.AddInParameter(cmd, "@HomeCountry", DbType.AnsiString, this.ReadProperty(HomeCountryProperty).DBValue);
                        db.AddInParameter(cmd, "@HomePostal", DbType.String, this.ReadProperty(HomePostalProperty));
                        db.AddInParameter(cmd, "@OtherAddress", DbType.String, this.ReadProperty(OtherAddressProperty));
                        db.AddInParameter(cmd, "@OtherCity", DbType.String, this.ReadProperty(OtherCityProperty));
                        db.AddInParameter(cmd, "@OtherProvince", DbType.Guid, this.ReadProperty(OtherProvinceProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherCountry", DbType.AnsiString, this.ReadProperty(OtherCountryProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherPostal", DbType.String, this.ReadProperty(OtherPostalProperty));
                        db.AddInParameter(cmd, "@AssistantPhone", DbType.String, this.ReadProperty(AssistantPhoneProperty));
                        db.AddInParameter(cmd, "@BusinessPhone", DbType.String, this.ReadProperty(BusinessPhoneProperty));
                        db.AddInParameter(cmd, "@BusinessPhone2", DbType.String, this.ReadProperty(BusinessPhone2Property));
                        db.AddInParameter(cmd, "@BusinessFax", DbType.String, this.ReadProperty(BusinessFaxProperty));
                        db.AddInParameter(cmd, "@CarPhone", DbType.String, this.ReadProperty(CarPhoneProperty));
                        db.AddInParameter(cmd, "@HomePhone", DbType.String, this.ReadProperty(HomePhoneProperty));
                        db.AddInParameter(cmd, "@HomePhone2", DbType.String, this.ReadProperty(HomePhone2Property));
                        db.AddInParameter(cmd, "@HomeFax", DbType.String, this.ReadProperty(HomeFaxProperty));
                        db.AddInParameter(cmd, "@ManagerPhone", DbType.String, this.ReadProperty(ManagerPhoneProperty));
                        db.AddInParameter(cmd, "@MobilePhone", DbType.String, this.ReadProperty(MobilePhoneProperty));
                        db.AddInParameter(cmd, "@OtherPhone", DbType.String, this.ReadProperty(OtherPhoneProperty));
                        db.AddInParameter(cmd, "@OtherFax", DbType.String, this.ReadProperty(OtherFaxProperty));
                        db.AddInParameter(cmd, "@Pager", DbType.String, this.ReadProperty(PagerProperty));
                        db.AddInParameter(cmd, "@PrimaryPhone", DbType.String, this.ReadProperty(PrimaryPhoneProperty));
                        // The email, web address, web password and country parameters use
                        // AnsiString, unlike the other text fields, which are sent as String.
                        db.AddInParameter(cmd, "@Email1", DbType.AnsiString, this.ReadProperty(Email1Property));
                        db.AddInParameter(cmd, "@Email2", DbType.AnsiString, this.ReadProperty(Email2Property));
                        db.AddInParameter(cmd, "@Email3", DbType.AnsiString, this.ReadProperty(Email3Property));
                        db.AddInParameter(cmd, "@WebAddress", DbType.AnsiString, this.ReadProperty(WebAddressProperty));
                        db.AddInParameter(cmd, "@WebPassword", DbType.AnsiString, this.ReadProperty(WebPasswordProperty));
                        db.AddInParameter(cmd, "@ContactText1", DbType.String, this.ReadProperty(ContactText1Property));
                        db.AddInParameter(cmd, "@ContactText2", DbType.String, this.ReadProperty(ContactText2Property));
                        db.AddInParameter(cmd, "@ContactText3", DbType.String, this.ReadProperty(ContactText3Property));
                        db.AddInParameter(cmd, "@ContactCode1", DbType.Guid, this.ReadProperty(ContactCode1Property).DBValue);
                        db.AddInParameter(cmd, "@ContactCode2", DbType.Guid, this.ReadProperty(ContactCode2Property).DBValue);
                        db.AddInParameter(cmd, "@ContactCode3", DbType.Guid, this.ReadProperty(ContactCode3Property).DBValue);
                        db.AddInParameter(cmd, "@AvailableToAll", DbType.Boolean, this.ReadProperty(AvailableToAllProperty));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, this.ReadProperty(DeletedProperty));
                        db.AddInParameter(cmd, "@Reference", DbType.Boolean, this.ReadProperty(ReferenceProperty));
                        db.AddInParameter(cmd, "@BusinessAddressLine2", DbType.String, this.ReadProperty(BusinessAddressLine2Property));
                        db.AddInParameter(cmd, "@BusinessAddressLine3", DbType.String, this.ReadProperty(BusinessAddressLine3Property));
                        db.AddInParameter(cmd, "@HomeAddressLine2", DbType.String, this.ReadProperty(HomeAddressLine2Property));
                        db.AddInParameter(cmd, "@HomeAddressLine3", DbType.String, this.ReadProperty(HomeAddressLine3Property));
                        db.AddInParameter(cmd, "@OtherAddressLine2", DbType.String, this.ReadProperty(OtherAddressLine2Property));
                        db.AddInParameter(cmd, "@OtherAddressLine3", DbType.String, this.ReadProperty(OtherAddressLine3Property));
                        db.AddInParameter(cmd, "@LCID", DbType.Int16, this.ReadProperty(LcidProperty));
                        db.AddInParameter(cmd, "@BusinessWorkLocationGroupId", DbType.Guid, this.ReadProperty(BusinessWorkLocationGroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessWorkLocationId", DbType.Guid, this.ReadProperty(BusinessWorkLocationIdProperty).DBValue);
                        db.AddInParameter(cmd, "@HomeWorkLocationGroupId", DbType.Guid, this.ReadProperty(HomeWorkLocationGroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@HomeWorkLocationId", DbType.Guid, this.ReadProperty(HomeWorkLocationIdProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherWorkLocationGroupId", DbType.Guid, this.ReadProperty(OtherWorkLocationGroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherWorkLocationId", DbType.Guid, this.ReadProperty(OtherWorkLocationIdProperty).DBValue);
                        db.AddInParameter(cmd, "@Name", DbType.String, this.ReadProperty(NameProperty));
                        // CustomerId is added last but binds by name to @CustomerId, the second
                        // column in the insert list.
                        db.AddInParameter(cmd, "@CustomerId", DbType.Guid, this.ReadProperty(CustomerIdProperty).DBValue);
                        
                        cmd.ExecuteNonQuery();
                    }
                    // The history item must be added to Histories before UpdateChildren runs,
                    // because UpdateChildren is what saves it inside this transaction.
                    CreateTraceHistoryRecordForInsert();
                    // Saves MyContact, GuestAccess, the guest users, the available-to list, the
                    // histories and any other loaded child field, passing the transaction on to
                    // each.
                    this.FieldManager.UpdateChildren(trans);
                    trans.Commit();
                }
                catch (Exception)
                {
                    // Rollback undoes the row and the child writes, and then the original
                    // exception is rethrown unchanged.
                    trans.Rollback();
                    throw;
                }

                con.Close();
            }
	        
            // Checked only after the commit. When GuestAccess reports InsufficientLicense, the
            // contact and its children are already saved by the time InsufficientLicenseException
            // is thrown.
            if (this.HasGuestAccess && this.GuestAccess.InsufficientLicense)
            {
                throw new InsufficientLicenseException();
            }
        }

        /// <summary>
        /// Updates a Contact.
        /// </summary>
        protected override void DataPortal_Update()
        {
            //Update the user fields
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), true));
            // if has guest access and webpassword is missing, generate a new one and encrypt it
            if (this.HasGuestAccess && string.IsNullOrEmpty(this.ReadProperty(WebPasswordProperty)))
            {
                // Generates a password in the same way as the insert, so a contact that gains
                // guest access on update gets one if none is set. When no GuestAccess object is
                // loaded, the else branch sets WebPassword to null instead. A GuestAccess that is
                // only marked deleted still counts as present.
                string password = CreatePassword();
                Crypto crypto = new Crypto();
                crypto.GenerateKey(Utility.AppendBracesToId(this.ReadProperty(ContactIdProperty).ToString().ToUpper()));
                password = crypto.Encrypt(password);
                this.LoadProperty(WebPasswordProperty, password);
            }
            else if (!HasGuestAccess)
            {
                //guest access was removed
                this.LoadProperty(WebPasswordProperty, null);
            }

			var db = CPUtilities.CreateDatabase();

            var query = new StringBuilder(1024);
            // Every column except ContactId, CustomerId and CreatedOn is overwritten from the
            // current properties, including CreatedBy with the value loaded earlier.
            query.Append("UPDATE   dbo.Contact ");
            query.Append("SET     Prefix = @Prefix ");
            query.Append("       ,FirstName = @FirstName ");
            query.Append("       ,MiddleName = @MiddleName ");
            query.Append("       ,LastName = @LastName ");
            query.Append("       ,Suffix = @Suffix ");
            query.Append("       ,ContactType = @ContactType ");
            query.Append("       ,Description = @Description ");
            query.Append("       ,Title = @Title ");
            query.Append("       ,Department = @Department ");
            query.Append("       ,Office = @Office ");
            query.Append("       ,Profession = @Profession ");
            query.Append("       ,ManagerName = @ManagerName ");
            query.Append("       ,AssistantName = @AssistantName ");
            query.Append("       ,NickName = @NickName ");
            query.Append("       ,SpouseName = @SpouseName ");
            query.Append("       ,Birthday = @Birthday ");
            query.Append("       ,Anniversary = @Anniversary ");
            query.Append("       ,BusinessAddress = @BusinessAddress ");
            query.Append("       ,BusinessCity = @BusinessCity ");
            query.Append("       ,BusinessProvince = @BusinessProvince ");
            query.Append("       ,BusinessCountry = @BusinessCountry ");
            query.Append("       ,BusinessPostal = @BusinessPostal ");
            query.Append("       ,HomeAddress = @HomeAddress ");
            query.Append("       ,HomeCity = @HomeCity ");
            query.Append("       ,HomeProvince = @HomeProvince ");
            query.Append("       ,HomeCountry = @HomeCountry ");
            query.Append("       ,HomePostal = @HomePostal ");
            query.Append("       ,OtherAddress = @OtherAddress ");
            query.Append("       ,OtherCity = @OtherCity ");
            query.Append("       ,OtherProvince = @OtherProvince ");
            query.Append("       ,OtherCountry = @OtherCountry ");
            query.Append("       ,OtherPostal = @OtherPostal ");
            query.Append("       ,AssistantPhone = @AssistantPhone ");
            query.Append("       ,BusinessPhone = @BusinessPhone ");
            query.Append("       ,BusinessPhone2 = @BusinessPhone2 ");
            query.Append("       ,BusinessFax = @BusinessFax ");
            query.Append("       ,CarPhone = @CarPhone ");
            query.Append("       ,HomePhone = @HomePhone ");
            query.Append("       ,HomePhone2 = @HomePhone2 ");
            query.Append("       ,HomeFax = @HomeFax ");
            query.Append("       ,ManagerPhone = @ManagerPhone ");
            query.Append("       ,MobilePhone = @MobilePhone ");
            query.Append("       ,OtherPhone = @OtherPhone ");
            query.Append("       ,OtherFax = @OtherFax ");
            query.Append("       ,Pager = @Pager ");
            query.Append("       ,PrimaryPhone = @PrimaryPhone ");
            query.Append("       ,Email1 = @Email1 ");
            query.Append("       ,Email2 = @Email2 ");
            query.Append("       ,Email3 = @Email3 ");
            query.Append("       ,WebAddress = @WebAddress ");
            query.Append("       ,WebPassword = @WebPassword ");
            query.Append("       ,ContactText1 = @ContactText1 ");
            query.Append("       ,ContactText2 = @ContactText2 ");
            query.Append("       ,ContactText3 = @ContactText3 ");
            query.Append("       ,ContactCode1 = @ContactCode1 ");
            query.Append("       ,ContactCode2 = @ContactCode2 ");
            query.Append("       ,ContactCode3 = @ContactCode3 ");
            query.Append("       ,AvailableToAll = @AvailableToAll ");
            query.Append("       ,CreatedBy = @CreatedBy ");
            // UpdatedOn takes the database clock, and the in-memory value is not refreshed
            // afterwards.
            query.Append("       ,UpdatedOn = GetDate() ");
            query.Append("       ,UpdatedBy = @UpdatedBy ");
            query.Append("       ,Deleted = @Deleted ");
            query.Append("       ,Reference = @Reference ");
            query.Append("       ,BusinessAddressLine2 = @BusinessAddressLine2 ");
            query.Append("       ,BusinessAddressLine3 = @BusinessAddressLine3 ");
            query.Append("       ,HomeAddressLine2 = @HomeAddressLine2 ");
            query.Append("       ,HomeAddressLine3 = @HomeAddressLine3 ");
            query.Append("       ,OtherAddressLine2 = @OtherAddressLine2 ");
            query.Append("       ,OtherAddressLine3 = @OtherAddressLine3 ");
            query.Append("       ,LCID = @LCID ");
            query.Append("       ,BusinessWorkLocationGroupId = @BusinessWorkLocationGroupId ");
            query.Append("       ,BusinessWorkLocationId = @BusinessWorkLocationId ");
            query.Append("       ,HomeWorkLocationGroupId = @HomeWorkLocationGroupId ");
            query.Append("       ,HomeWorkLocationId = @HomeWorkLocationId ");
            query.Append("       ,OtherWorkLocationGroupId = @OtherWorkLocationGroupId ");
            query.Append("       ,OtherWorkLocationId = @OtherWorkLocationId ");
            query.Append("       ,Name = @Name ");
            // The WHERE clause keys on ContactId alone.
            query.Append("WHERE   ContactId = @ContactId ");
            
            using (System.Data.SqlClient.SqlConnection con = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                con.Open();
                // start transactions
                DbTransaction trans = con.BeginTransaction();
                
                try
                {
                    using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                    {
                        cmd.Connection = con;
                        // The command is tied to the transaction for the same reason as in the
                        // insert.
                        cmd.Transaction = trans;

                        // The parameters mirror DataPortal_Insert, except that @CustomerId is
                        // absent because the UPDATE text has no CustomerId column. The customer
                        // link therefore cannot change on update.
                        db.AddInParameter(cmd, "@ContactId", DbType.Guid, this.ReadProperty(ContactIdProperty));
                        db.AddInParameter(cmd, "@Prefix", DbType.String, this.ReadProperty(PrefixProperty));
                        db.AddInParameter(cmd, "@FirstName", DbType.String, this.ReadProperty(FirstNameProperty));
                        db.AddInParameter(cmd, "@MiddleName", DbType.String, this.ReadProperty(MiddleNameProperty));
                        db.AddInParameter(cmd, "@LastName", DbType.String, this.ReadProperty(LastNameProperty));
                        db.AddInParameter(cmd, "@Suffix", DbType.String, this.ReadProperty(SuffixProperty));
                        db.AddInParameter(cmd, "@ContactType", DbType.Guid, this.ReadProperty(ContactTypeProperty).DBValue);
                        db.AddInParameter(cmd, "@Description", DbType.String, this.ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@Title", DbType.String, this.ReadProperty(TitleProperty));
                        db.AddInParameter(cmd, "@Department", DbType.String, this.ReadProperty(DepartmentProperty));
                        db.AddInParameter(cmd, "@Office", DbType.String, this.ReadProperty(OfficeProperty));
                        db.AddInParameter(cmd, "@Profession", DbType.String, this.ReadProperty(ProfessionProperty));
                        db.AddInParameter(cmd, "@ManagerName", DbType.String, this.ReadProperty(ManagerNameProperty));
                        db.AddInParameter(cmd, "@AssistantName", DbType.String, this.ReadProperty(AssistantNameProperty));
                        db.AddInParameter(cmd, "@NickName", DbType.String, this.ReadProperty(NickNameProperty));
                        db.AddInParameter(cmd, "@SpouseName", DbType.String, this.ReadProperty(SpouseNameProperty));
                        db.AddInParameter(cmd, "@Birthday", DbType.DateTime, this.ReadProperty(BirthdayProperty).DBValue);
                        db.AddInParameter(cmd, "@Anniversary", DbType.DateTime, this.ReadProperty(AnniversaryProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessAddress", DbType.String, this.ReadProperty(BusinessAddressProperty));
                        db.AddInParameter(cmd, "@BusinessCity", DbType.String, this.ReadProperty(BusinessCityProperty));
                        db.AddInParameter(cmd, "@BusinessProvince", DbType.Guid, this.ReadProperty(BusinessProvinceProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessCountry", DbType.AnsiString, this.ReadProperty(BusinessCountryProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessPostal", DbType.String, this.ReadProperty(BusinessPostalProperty));
                        db.AddInParameter(cmd, "@HomeAddress", DbType.String, this.ReadProperty(HomeAddressProperty));
                        db.AddInParameter(cmd, "@HomeCity", DbType.String, this.ReadProperty(HomeCityProperty));
                        db.AddInParameter(cmd, "@HomeProvince", DbType.Guid, this.ReadProperty(HomeProvinceProperty).DBValue);
                        db.AddInParameter(cmd, "@HomeCountry", DbType.AnsiString, this.ReadProperty(HomeCountryProperty).DBValue);
                        db.AddInParameter(cmd, "@HomePostal", DbType.String, this.ReadProperty(HomePostalProperty));
                        db.AddInParameter(cmd, "@OtherAddress", DbType.String, this.ReadProperty(OtherAddressProperty));
                        db.AddInParameter(cmd, "@OtherCity", DbType.String, this.ReadProperty(OtherCityProperty));
                        db.AddInParameter(cmd, "@OtherProvince", DbType.Guid, this.ReadProperty(OtherProvinceProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherCountry", DbType.AnsiString, this.ReadProperty(OtherCountryProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherPostal", DbType.String, this.ReadProperty(OtherPostalProperty));
                        db.AddInParameter(cmd, "@AssistantPhone", DbType.String, this.ReadProperty(AssistantPhoneProperty));
                        db.AddInParameter(cmd, "@BusinessPhone", DbType.String, this.ReadProperty(BusinessPhoneProperty));
                        db.AddInParameter(cmd, "@BusinessPhone2", DbType.String, this.ReadProperty(BusinessPhone2Property));
                        db.AddInParameter(cmd, "@BusinessFax", DbType.String, this.ReadProperty(BusinessFaxProperty));
                        db.AddInParameter(cmd, "@CarPhone", DbType.String, this.ReadProperty(CarPhoneProperty));
                        db.AddInParameter(cmd, "@HomePhone", DbType.String, this.ReadProperty(HomePhoneProperty));
                        db.AddInParameter(cmd, "@HomePhone2", DbType.String, this.ReadProperty(HomePhone2Property));
                        db.AddInParameter(cmd, "@HomeFax", DbType.String, this.ReadProperty(HomeFaxProperty));
                        db.AddInParameter(cmd, "@ManagerPhone", DbType.String, this.ReadProperty(ManagerPhoneProperty));
                        db.AddInParameter(cmd, "@MobilePhone", DbType.String, this.ReadProperty(MobilePhoneProperty));
                        db.AddInParameter(cmd, "@OtherPhone", DbType.String, this.ReadProperty(OtherPhoneProperty));
                        db.AddInParameter(cmd, "@OtherFax", DbType.String, this.ReadProperty(OtherFaxProperty));
                        db.AddInParameter(cmd, "@Pager", DbType.String, this.ReadProperty(PagerProperty));
                        db.AddInParameter(cmd, "@PrimaryPhone", DbType.String, this.ReadProperty(PrimaryPhoneProperty));
                        db.AddInParameter(cmd, "@Email1", DbType.AnsiString, this.ReadProperty(Email1Property));
                        db.AddInParameter(cmd, "@Email2", DbType.AnsiString, this.ReadProperty(Email2Property));
                        db.AddInParameter(cmd, "@Email3", DbType.AnsiString, this.ReadProperty(Email3Property));
                        db.AddInParameter(cmd, "@WebAddress", DbType.AnsiString, this.ReadProperty(WebAddressProperty));
                        db.AddInParameter(cmd, "@WebPassword", DbType.AnsiString, this.ReadProperty(WebPasswordProperty));
                        db.AddInParameter(cmd, "@ContactText1", DbType.String, this.ReadProperty(ContactText1Property));
                        db.AddInParameter(cmd, "@ContactText2", DbType.String, this.ReadProperty(ContactText2Property));
                        db.AddInParameter(cmd, "@ContactText3", DbType.String, this.ReadProperty(ContactText3Property));
                        db.AddInParameter(cmd, "@ContactCode1", DbType.Guid, this.ReadProperty(ContactCode1Property).DBValue);
                        db.AddInParameter(cmd, "@ContactCode2", DbType.Guid, this.ReadProperty(ContactCode2Property).DBValue);
                        db.AddInParameter(cmd, "@ContactCode3", DbType.Guid, this.ReadProperty(ContactCode3Property).DBValue);
                        db.AddInParameter(cmd, "@AvailableToAll", DbType.Boolean, this.ReadProperty(AvailableToAllProperty));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, this.ReadProperty(DeletedProperty));
                        db.AddInParameter(cmd, "@Reference", DbType.Boolean, this.ReadProperty(ReferenceProperty));
                        db.AddInParameter(cmd, "@BusinessAddressLine2", DbType.String, this.ReadProperty(BusinessAddressLine2Property));
                        db.AddInParameter(cmd, "@BusinessAddressLine3", DbType.String, this.ReadProperty(BusinessAddressLine3Property));
                        db.AddInParameter(cmd, "@HomeAddressLine2", DbType.String, this.ReadProperty(HomeAddressLine2Property));
                        db.AddInParameter(cmd, "@HomeAddressLine3", DbType.String, this.ReadProperty(HomeAddressLine3Property));
                        db.AddInParameter(cmd, "@OtherAddressLine2", DbType.String, this.ReadProperty(OtherAddressLine2Property));
                        db.AddInParameter(cmd, "@OtherAddressLine3", DbType.String, this.ReadProperty(OtherAddressLine3Property));
                        db.AddInParameter(cmd, "@LCID", DbType.Int16, this.ReadProperty(LcidProperty));
                        db.AddInParameter(cmd, "@BusinessWorkLocationGroupId", DbType.Guid, this.ReadProperty(BusinessWorkLocationGroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BusinessWorkLocationId", DbType.Guid, this.ReadProperty(BusinessWorkLocationIdProperty).DBValue);
                        db.AddInParameter(cmd, "@HomeWorkLocationGroupId", DbType.Guid, this.ReadProperty(HomeWorkLocationGroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@HomeWorkLocationId", DbType.Guid, this.ReadProperty(HomeWorkLocationIdProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherWorkLocationGroupId", DbType.Guid, this.ReadProperty(OtherWorkLocationGroupIdProperty).DBValue);
                        db.AddInParameter(cmd, "@OtherWorkLocationId", DbType.Guid, this.ReadProperty(OtherWorkLocationIdProperty).DBValue);
                        db.AddInParameter(cmd, "@Name", DbType.String, this.ReadProperty(NameProperty));
                        
                        cmd.ExecuteNonQuery();
                    }
                    // Added before UpdateChildren for the same reason as in the insert: that call
                    // saves the new history item inside this transaction.
                    CreateTraceHistoryRecordForUpdate();

                    // update children
                    this.FieldManager.UpdateChildren(trans);

                    // commit transactions
                    trans.Commit();
                }
                catch (Exception)
                {
                    // rollback transactions
                    trans.Rollback();
                    // The rollback has already run, and the exception reaches the caller
                    // unchanged.
                    throw;
                }

                con.Close();
            }


            if (this.HasGuestAccess && this.GuestAccess.InsufficientLicense)
            {
                // As in the insert, this is thrown after the commit, so the update is already
                // saved.
                throw new InsufficientLicenseException();
            }
        }

        /// <summary>
        /// Deletes the loaded Contact
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Uses the loaded ContactId, so deleting a fetched object takes the same path as the
            // static DeleteContact.
            DataPortal_Delete(new SingleCriteria<ContactEntity, Guid>(this.ContactId));
        }
        /// <summary>
        /// Deletes a Contact
        /// </summary>
        /// <param name="criteria">The Id of the Contact object to delete</param>
        protected void DataPortal_Delete(SingleCriteria<ContactEntity, Guid> criteria)
        {
            //Update the user fields
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), true));

			// The delete runs in up to three steps, each on its own connection and none inside a
			// transaction: the DeleteContact procedure, an optional license update, then
			// UDF_DeleteEntities.
			var db = CPUtilities.CreateDatabase();

            bool successDeleted = false;
            bool guestAccess = false;
            
            using (var con = (SqlConnection)db.CreateConnection())
            {
                con.Open();
                using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DeleteContact"))
                {
                    cmd.Connection = con;

                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, criteria.Value);
					// The logged-in user, just loaded into UpdatedBy, is sent to the procedure as
					// @ResourceId.
					db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                    // @Deleted and @GuestAccess are declared as Boolean outputs and read back
                    // after execution.
                    db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);
                    db.AddOutParameter(cmd, "@GuestAccess", DbType.Boolean, 1);
                    
                    cmd.ExecuteNonQuery();
                    
                    // Convert.ToBoolean throws on a DBNull output, so the procedure must set both
                    // flags.
                    successDeleted = Convert.ToBoolean(db.GetParameterValue(cmd, "@Deleted"));
                    guestAccess = Convert.ToBoolean(db.GetParameterValue(cmd, "@GuestAccess"));

                }
                con.Close();
            }

            // A failed delete throws RecordNotDeletedWarning before the license step and the
            // entity cleanup, so neither of them runs.
            if (!successDeleted) 
            {
                //couldn't delete, throw a warning.
                throw new RecordNotDeletedWarning();
            }
            if (guestAccess) //deleted a contact with guest access, decrement license count
            {
                // A LicenseException from UpdateLicence stops the method here, after the contact
                // is already deleted and before UDF_DeleteEntities runs.
                this.UpdateLicence();
            }

            using (SqlConnection con = (SqlConnection)db.CreateConnection())
            {
                con.Open();
                using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "UDF_DeleteEntities"))
                {
                    cmd.Connection = con;

                    // "CON" and the id identify this contact to UDF_DeleteEntities. TeamFolders
                    // uses the same entity string.
                    db.AddInParameter(cmd, "@Entity", DbType.String, "CON");
                    db.AddInParameter(cmd, "@EntityId", DbType.Guid, criteria.Value);
                    
                    cmd.ExecuteNonQuery();
                }
                con.Close();
            }
            
        }

        /// <summary>
        /// Checks the license and updates the licence count
        /// </summary>
        private void UpdateLicence()
        {
            // ModifyUsage is called with "GUL", 1 and false, and any non-zero return is treated as
            // failure and raised as LicenseException.
            var license = new CPLicenses();
            int returnValue = license.ModifyUsage("GUL", 1, false);
            if (returnValue != 0)
            {
                throw new LicenseException();
            }
        }

        /// <summary>
        /// Method to check whether a contact's company is a reference company
        /// </summary>
        /// <param name="sCustomerId">Primary key for Customer table</param>
        /// <returns>True/False</returns>
        public bool IsCustomerReference(Guid sCustomerId)
        {
            bool bReturnValue = false;

            // Guid.Empty returns false straight away, with no query.
            if (sCustomerId == Guid.Empty)
            {
                return bReturnValue;
            }

            string sSQLQuery;
            object iAnswer;

            // Matches only customers whose Deleted flag is 0, and reads WITH (NOLOCK), which in
            // SQL Server allows reading rows that are not yet committed.
            sSQLQuery = "SELECT Reference FROM " + "Customer" + "  WITH (NOLOCK) WHERE CustomerID = @CustomerId " + "AND Deleted = 0 ";

            SqlDatabase database = CPUtilities.CreateDatabase();
            SqlConnection dbconnection = (SqlConnection)database.CreateConnection();
            dbconnection.Open();

            using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sSQLQuery))
            {
                dbCommand.Connection = dbconnection;

                database.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, sCustomerId);

                // ExecuteScalar returns null when no row matches, for example when the customer is
                // missing or deleted. Otherwise it returns the Reference column of the first row.
                iAnswer = dbCommand.ExecuteScalar();
            }
            dbconnection.Close();

            // No row gives false. Otherwise the Reference value decides, so a stored true is the
            // only way to get true.
            if (null == iAnswer)
            {
                bReturnValue = false;
                return bReturnValue;
            }
            else if (Convert.ToBoolean(iAnswer))
            {
                bReturnValue = true;
            }
            

            return bReturnValue;
        }

        internal static string CreatePassword()
        {
            byte[] randomBytes = new byte[8];
            using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create())
            {
                rng.GetBytes(randomBytes);
            }
            // The top 53 bits of the random 64-bit value are divided by 2^53, giving a double in
            // [0, 1). With all bits set the result is (2^53 - 1) / 2^53, just under 1, and with
            // all bits clear it is 0.
            double randomValue = (BitConverter.ToUInt64(randomBytes, 0) >> 11) / (double)(1UL << 53);

            string value;
            int pointLocation;
            // The separator comes from the current thread's culture, the same culture
            // Convert.ToString uses below, so under a comma culture the code looks for a comma.
            string sDecimalSeparator = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;

            // Scaling by 10000 gives a value below 10000, formatted with the current culture.
            value = Convert.ToString(randomValue * 10000);
            pointLocation = value.IndexOf(sDecimalSeparator);

            // When the separator is at index 0, only the last four characters of the string are
            // kept.
            if (pointLocation == 0)
                value = value.Substring(value.Length - 4);
            else
            {
                // For example, with 1234.5678901 the separator is at index 4. Substring(0, 4)
                // gives 1234 and Substring(12 - 4) gives 8901, so the joined 12348901 is cut to
                // its last four characters, 8901.
                value = value.Substring(0, 4) + value.Substring(value.Length - pointLocation);
                value = value.Substring(value.Length - 4);
            }

            // The result is a four-character string, which the insert and update paths encrypt
            // before storing.
            return value;
        }
        #endregion //DataPortal Methods

        #region Trace History

        /// <summary>
        /// SetupPropertyTracking resets this to a new empty dictionary at the end of each create
        /// and fetch path. Its keys are strings and its values are IDataField entries.
        /// </summary>
        public Csla.Core.MobileDictionary<String, IDataField> OriginalValues
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes the original values for trace history
        /// </summary>
        public void SetupPropertyTracking()
        {
            // tracking
            OriginalValues = new Csla.Core.MobileDictionary<String, IDataField>();
        }
        
        /// <summary>
        /// Create the Trace History Record for Insert
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
            // NewHistoryItem takes the customer key, so CustomerId must be loaded. Reading
            // Histories here may trigger its first lazy-load query during the save.
            CustomerHistoryEntity history = Histories.NewHistoryItem(this.CustomerId.Id);

            history.CustomerHistoryType = "Contact";
            // Filter is set to 1, the same value passed to GetContactHistories when the list
            // loads.
            history.Filter = 1;
            history.ReferenceId = this.ContactId;
            history.Trace = GenerateTraceForInsert();
            // The user-entered HistoryComment travels with the generated trace, and it may be
            // null.
            history.Comments = this.HistoryComment;
            // The history's CreatedBy is built from the logged-in user again, independently of
            // this contact's CreatedBy field.
            history.CreatedBy = new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            // Adding the item to Histories is what lets the caller's UpdateChildren save it in the
            // same transaction as the contact row.
            this.Histories.Add(history);
        }

        /// <summary>
        /// Generate the History Trace Information
        /// </summary>
        /// <returns>Trace string</returns>
        public string GenerateTraceForInsert()
        {
            StringBuilder trace = new StringBuilder(512);
            // Loads the page content for a single id, the first of the two ids listed in
            // AddBusinessRules.
            PageContentNameValueList pc = PageContentNameValueList.GetStrings(new string[] {"64466"});
            // The active resource for the logged-in user supplies the name placed after the label.
            string resource = Resource.ResourceInfo.GetActiveResource(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())).Name;
            // With a label L and a resource name R, the trace reads L|2||R: the label, the literal
            // 2, an empty field, then the name.
            trace.AppendFormat("{0}|2||{1}", pc.GetPageContentValue("64466"), resource);
            return trace.ToString();
        }

        /// <summary>
        /// Create the Trace History for Update
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
            // Built the same way as the insert record, differing only in the trace text it stores.
            CustomerHistoryEntity history = Histories.NewHistoryItem(this.CustomerId.Id);

            history.CustomerHistoryType = "Contact";
            history.Filter = 1;
            history.ReferenceId = this.ContactId;
            // The trace uses the update label, so the history can be told apart from the one
            // written on insert.
            history.Trace = GenerateTraceForUpdate();
            history.Comments = this.HistoryComment;
            history.CreatedBy = new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            this.Histories.Add(history);
        }

        /// <summary>
        /// Generate the Trace History for update
        /// </summary>
        /// <returns>Trace string for Update History</returns>
        public string GenerateTraceForUpdate()
        {
			StringBuilder trace = new StringBuilder(512);
            //Get the page content of "Contact modified "
            PageContentNameValueList pc = PageContentNameValueList.GetStrings(new string[] {"75338"});
		    // The same resource lookup as the insert trace, which again requires a valid logged-in
		    // user Guid in GlobalContext.
		    string resource = Resource.ResourceInfo.GetActiveResource(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())).Name;
            // Uses the same layout as the insert trace but the second id, so a label M and a
            // resource R give M|2||R.
            trace.AppendFormat("{0}|2||{1}", pc.GetPageContentValue("75338"), resource);
            return trace.ToString();
        }
        #endregion //Trace History

        #region Property Registration

        /// <summary>
        /// Each RegisterProperty call takes its name from the lambda. These static fields are the
        /// keys passed to every GetProperty, SetProperty, LoadProperty and ReadProperty call above.
        /// </summary>
        public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(p => p.ContactId);
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);
        public static readonly PropertyInfo<string> PrefixProperty = RegisterProperty<string>(p => p.Prefix);
        public static readonly PropertyInfo<string> FirstNameProperty = RegisterProperty<string>(p => p.FirstName);
        public static readonly PropertyInfo<string> MiddleNameProperty = RegisterProperty<string>(p => p.MiddleName);
        public static readonly PropertyInfo<string> LastNameProperty = RegisterProperty<string>(p => p.LastName);
        public static readonly PropertyInfo<string> SuffixProperty = RegisterProperty<string>(p => p.Suffix);
        public static readonly PropertyInfo<IdentityField<Guid?>> ContactTypeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ContactType);
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public static readonly PropertyInfo<string> TitleProperty = RegisterProperty<string>(p => p.Title);
        public static readonly PropertyInfo<string> DepartmentProperty = RegisterProperty<string>(p => p.Department);
        public static readonly PropertyInfo<string> OfficeProperty = RegisterProperty<string>(p => p.Office);
        public static readonly PropertyInfo<string> ProfessionProperty = RegisterProperty<string>(p => p.Profession);
        public static readonly PropertyInfo<string> ManagerNameProperty = RegisterProperty<string>(p => p.ManagerName);
        public static readonly PropertyInfo<string> AssistantNameProperty = RegisterProperty<string>(p => p.AssistantName);
        public static readonly PropertyInfo<string> NickNameProperty = RegisterProperty<string>(p => p.NickName);
        public static readonly PropertyInfo<string> SpouseNameProperty = RegisterProperty<string>(p => p.SpouseName);
        public static readonly PropertyInfo<SmartDate> BirthdayProperty = RegisterProperty<SmartDate>(p => p.Birthday);
        public static readonly PropertyInfo<SmartDate> AnniversaryProperty = RegisterProperty<SmartDate>(p => p.Anniversary);
        public static readonly PropertyInfo<string> BusinessAddressProperty = RegisterProperty<string>(p => p.BusinessAddress);
        public static readonly PropertyInfo<string> BusinessCityProperty = RegisterProperty<string>(p => p.BusinessCity);
        public static readonly PropertyInfo<IdentityField<Guid>> BusinessProvinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.BusinessProvince);
        public static readonly PropertyInfo<IdentityField<string>> BusinessCountryProperty = RegisterProperty<IdentityField<string>>(p => p.BusinessCountry);
        public static readonly PropertyInfo<string> BusinessPostalProperty = RegisterProperty<string>(p => p.BusinessPostal);
        public static readonly PropertyInfo<string> HomeAddressProperty = RegisterProperty<string>(p => p.HomeAddress);
        public static readonly PropertyInfo<string> HomeCityProperty = RegisterProperty<string>(p => p.HomeCity);
        public static readonly PropertyInfo<IdentityField<Guid>> HomeProvinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.HomeProvince);
        public static readonly PropertyInfo<IdentityField<string>> HomeCountryProperty = RegisterProperty<IdentityField<string>>(p => p.HomeCountry);
        public static readonly PropertyInfo<string> HomePostalProperty = RegisterProperty<string>(p => p.HomePostal);
        public static readonly PropertyInfo<string> OtherAddressProperty = RegisterProperty<string>(p => p.OtherAddress);
        public static readonly PropertyInfo<string> OtherCityProperty = RegisterProperty<string>(p => p.OtherCity);
        public static readonly PropertyInfo<IdentityField<Guid>> OtherProvinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.OtherProvince);
        public static readonly PropertyInfo<IdentityField<string>> OtherCountryProperty = RegisterProperty<IdentityField<string>>(p => p.OtherCountry);
        public static readonly PropertyInfo<string> OtherPostalProperty = RegisterProperty<string>(p => p.OtherPostal);
        public static readonly PropertyInfo<string> AssistantPhoneProperty = RegisterProperty<string>(p => p.AssistantPhone);
        public static readonly PropertyInfo<string> BusinessPhoneProperty = RegisterProperty<string>(p => p.BusinessPhone);
        public static readonly PropertyInfo<string> BusinessPhone2Property = RegisterProperty<string>(p => p.BusinessPhone2);
        public static readonly PropertyInfo<string> BusinessFaxProperty = RegisterProperty<string>(p => p.BusinessFax);
        public static readonly PropertyInfo<string> CarPhoneProperty = RegisterProperty<string>(p => p.CarPhone);
        public static readonly PropertyInfo<string> HomePhoneProperty = RegisterProperty<string>(p => p.HomePhone);
        public static readonly PropertyInfo<string> HomePhone2Property = RegisterProperty<string>(p => p.HomePhone2);
        public static readonly PropertyInfo<string> HomeFaxProperty = RegisterProperty<string>(p => p.HomeFax);
        public static readonly PropertyInfo<string> ManagerPhoneProperty = RegisterProperty<string>(p => p.ManagerPhone);
        public static readonly PropertyInfo<string> MobilePhoneProperty = RegisterProperty<string>(p => p.MobilePhone);
        public static readonly PropertyInfo<string> OtherPhoneProperty = RegisterProperty<string>(p => p.OtherPhone);
        public static readonly PropertyInfo<string> OtherFaxProperty = RegisterProperty<string>(p => p.OtherFax);
        public static readonly PropertyInfo<string> PagerProperty = RegisterProperty<string>(p => p.Pager);
        public static readonly PropertyInfo<string> PrimaryPhoneProperty = RegisterProperty<string>(p => p.PrimaryPhone);
        public static readonly PropertyInfo<string> Email1Property = RegisterProperty<string>(p => p.Email1);
        public static readonly PropertyInfo<string> Email2Property = RegisterProperty<string>(p => p.Email2);
        public static readonly PropertyInfo<string> Email3Property = RegisterProperty<string>(p => p.Email3);
        public static readonly PropertyInfo<string> WebAddressProperty = RegisterProperty<string>(p => p.WebAddress);
        public static readonly PropertyInfo<string> WebPasswordProperty = RegisterProperty<string>(p => p.WebPassword);
        public static readonly PropertyInfo<string> ContactText1Property = RegisterProperty<string>(p => p.ContactText1);
        public static readonly PropertyInfo<string> ContactText2Property = RegisterProperty<string>(p => p.ContactText2);
        public static readonly PropertyInfo<string> ContactText3Property = RegisterProperty<string>(p => p.ContactText3);
        public static readonly PropertyInfo<IdentityField<Guid?>> ContactCode1Property = RegisterProperty<IdentityField<Guid?>>(p => p.ContactCode1);
        public static readonly PropertyInfo<IdentityField<Guid?>> ContactCode2Property = RegisterProperty<IdentityField<Guid?>>(p => p.ContactCode2);
        public static readonly PropertyInfo<IdentityField<Guid?>> ContactCode3Property = RegisterProperty<IdentityField<Guid?>>(p => p.ContactCode3);
        public static readonly PropertyInfo<bool> AvailableToAllProperty = RegisterProperty<bool>(p => p.AvailableToAll);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        /// <summary>
        /// ReferenceProperty is registered against CustomerReference, so the field name and the
        /// property name differ.
        /// </summary>
        public static readonly PropertyInfo<bool> ReferenceProperty = RegisterProperty<bool>(p => p.CustomerReference);
        public static readonly PropertyInfo<string> BusinessAddressLine2Property = RegisterProperty<string>(p => p.BusinessAddressLine2);
        public static readonly PropertyInfo<string> BusinessAddressLine3Property = RegisterProperty<string>(p => p.BusinessAddressLine3);
        public static readonly PropertyInfo<string> HomeAddressLine2Property = RegisterProperty<string>(p => p.HomeAddressLine2);
        public static readonly PropertyInfo<string> HomeAddressLine3Property = RegisterProperty<string>(p => p.HomeAddressLine3);
        public static readonly PropertyInfo<string> OtherAddressLine2Property = RegisterProperty<string>(p => p.OtherAddressLine2);
        public static readonly PropertyInfo<string> OtherAddressLine3Property = RegisterProperty<string>(p => p.OtherAddressLine3);
        public static readonly PropertyInfo<short> LcidProperty = RegisterProperty<short>(p => p.Lcid);
        public static readonly PropertyInfo<IdentityField<Guid>> BusinessWorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BusinessWorkLocationGroupId);
        public static readonly PropertyInfo<IdentityField<Guid>> BusinessWorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BusinessWorkLocationId);
        public static readonly PropertyInfo<IdentityField<Guid>> HomeWorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.HomeWorkLocationGroupId);
        public static readonly PropertyInfo<IdentityField<Guid>> HomeWorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.HomeWorkLocationId);
        public static readonly PropertyInfo<IdentityField<Guid>> OtherWorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.OtherWorkLocationGroupId);
        public static readonly PropertyInfo<IdentityField<Guid>> OtherWorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.OtherWorkLocationId);
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
        /// <summary>
        /// Child objects are registered like plain fields. Loading them through LoadProperty puts
        /// them in the FieldManager, which UpdateChildren walks during a save.
        /// </summary>
        public static readonly PropertyInfo<ContactAvailableToEntityList> ContactAvailableToEntitiesProperty = RegisterProperty<ContactAvailableToEntityList>(p => p.AvailableToEntities);
        /// <summary>
        /// Histories, attachments and team folders start unloaded, and their getters fill them on
        /// first read.
        /// </summary>
        public static readonly PropertyInfo<CustomerHistoryEntityList> ContactHistoriesProperty = RegisterProperty<CustomerHistoryEntityList>(p => p.Histories);
        public static readonly PropertyInfo<Shared.KnowledgeManagementAttachmentList> AttachmentsProperty = RegisterProperty<Shared.KnowledgeManagementAttachmentList>(p => p.ContactAttachments);
        public static readonly PropertyInfo<MyContactEntity> MyContactProperty = RegisterProperty<MyContactEntity>(p => p.MyContact);
        public static readonly PropertyInfo<GuestAccessEntity> GuestAccessProperty = RegisterProperty<GuestAccessEntity>(p => p.GuestAccess);
        public static readonly PropertyInfo<GuestAccessUserEntityList> GuestAccessUsersProperty = RegisterProperty<GuestAccessUserEntityList>(p => p.GuestAccessUsers);
        public static readonly PropertyInfo<string> HistoryCommentProperty = RegisterProperty<string>(p => p.HistoryComment);
        public static readonly PropertyInfo<bool> IsDeleteAllowedProperty = RegisterProperty<bool>(p => p.IsDeleteAllowed);
        public static readonly PropertyInfo<bool> IsCreatorProperty = RegisterProperty<bool>(p => p.IsCreator);
        public static readonly PropertyInfo<TeamFolder.TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolder.TeamFolderEntityList>(p => p.TeamFolders);

        #endregion //Property Registration

        #region Criteria

        /// <summary>
        /// The criteria classes are Serializable and keep a parameterless constructor so the data
        /// portal can carry and rebuild them. This one holds only a contact id.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteAllowed : CPCriteriaBase<CriteriaDeleteAllowed>
        {
            internal Guid ContactId { get; set; }

            internal CriteriaDeleteAllowed()
            {
            }

            internal CriteriaDeleteAllowed(Guid contactId)
            {
                ContactId = contactId;
            }
        }

        /// <summary>
        /// Holds the id for the new contact and the customer to copy from. Its type is what selects
        /// the matching DataPortal_Create overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateFromCustomer : CPCriteriaBase<CriteriaCreateFromCustomer>
        {
            internal Guid NewContactId { get; set; }
            internal Guid CustomerId { get; set; }

            internal CriteriaCreateFromCustomer()
            {
            }

            internal CriteriaCreateFromCustomer(Guid newContactId, Guid customerId)
            {
                NewContactId = newContactId;
                CustomerId = customerId;
            }
        }

        /// <summary>
        /// Holds the contact, the temporary password and the token id that DataPortal_Create writes
        /// to the ForgotPassword row.
        /// </summary>
        [Serializable()]
        protected internal class ResetPasswordCriteria : CPCriteriaBase<ResetPasswordCriteria>
        {
            internal Guid ContactId { get; set; }
            internal string Password { get; set; }
            internal Guid TokenId { get; set; }

            internal ResetPasswordCriteria()
            {
            }

            internal ResetPasswordCriteria(Guid contactId, string password, Guid tokenId)
            {
                ContactId = contactId;
                Password = password;
                TokenId = tokenId;
            }
        }

        /// <summary>
        /// Holds the contact and the new WebPassword value, which is written as given.
        /// </summary>
        [Serializable()]
        protected internal class UpdatePasswordCriteria : CPCriteriaBase<UpdatePasswordCriteria>
        {
            internal Guid ContactId { get; set; }
            internal string Password { get; set; }

            internal UpdatePasswordCriteria()
            {
            }

            internal UpdatePasswordCriteria(Guid contactId, string password)
            {
                ContactId = contactId;
                Password = password;
            }
        }

        /// <summary>
        /// Holds the contact and the flag to store in ResetPwd.
        /// </summary>
        [Serializable()]
        protected internal class SetForgotPasswordCriteria : CPCriteriaBase<SetForgotPasswordCriteria>
        {
            internal Guid ContactId { get; set; }
            internal bool Value { get; set; }

            internal SetForgotPasswordCriteria()
            {
            }

            internal SetForgotPasswordCriteria(Guid contactId, bool value)
            {
                ContactId = contactId;
                Value = value;
            }
        }

        #endregion //Criteria
    }
}
