/*
 * Builds, loads, deletes and copies resource business objects through the CSLA DataPortal,
 * registers their validation rules, and runs direct SQL for password reset flows. Each static
 * factory wraps its arguments in a criteria object and calls DataPortal.Create, Fetch or Delete,
 * and the portal picks the DataPortal_ method whose parameter matches that criteria type.
 * AddBusinessRules loads page content and metadata for a fixed key list and passes them to
 * AddRules, which attaches the metadata rules and then the static length and cross-field rules. A
 * new resource gets identity fields and empty child lists first, then defaults, property tracking
 * and a rule check, and last the handlers on the Features and Roles collections. The three
 * password handlers each open their own connection and run one parameterised SQL batch without
 * loading any properties onto the entity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Csla;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Csla.Core;
using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Validator;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Entity class for Resource. This class inherits from Albezo.CommonServices.BO.CPBusinessBase class and implements IPropertyTracking
    /// </summary>
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, CommonServices.BO.IPropertyTracking, CommonServices.BO.IMetadata
    {
        /// <summary>
        /// Public and starts as an empty string, so it is not null until something assigns null.
        /// </summary>
        public string HistoryId = string.Empty;

        /// <summary>
        /// Created empty with each instance, so callers can add to it without a null check.
        /// </summary>
        public Dictionary<string, bool> addedFeaturesLicenced = new Dictionary<string, bool>();

        /// <summary>
        /// Created empty with each instance, like addedFeaturesLicenced.
        /// </summary>
        public Dictionary<string, bool> deletedFeaturesLicenced = new Dictionary<string, bool>();

        /// <summary>
        /// Private and created empty with each instance.
        /// </summary>
        private Dictionary<string, bool> oldFeaturesLicenced = new Dictionary<string, bool>();

        /// <summary>
        /// Per-instance list that starts empty.
        /// </summary>
        List<string> removedFeatures = new List<string>();

        /// <summary>
        /// Per-instance list of role ids that starts empty.
        /// </summary>
        List<Guid> removedRoles = new List<Guid>();

        /// <summary>
        /// Default Constructor
        /// </summary>
        public ResourceEntity()
        {
            // Turns off CSLA's IEditableObject handling, so BeginEdit, CancelEdit and EndEdit
            // calls from data binding do not open or roll back edit levels on this object.
            DisableIEditableObject = true;
        }

        #region "MetaData"

        /// <summary>
        /// CSLA calls this when it builds the rule set for the type, not on each property change.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Runs first, so the base class's rules are in place before the resource-specific ones
            // are added.
            base.AddBusinessRules();
            // Page-content keys that are sent to the loader. MobileList is CSLA's serialisable
            // list type.
            MobileList<string> tempPageContentAttrList = new MobileList<string> {
           "99999"
           , "99998" // RecordStamp
           , "73153" // Name
           , "74134" // FirstName
           , "44211" // MiddleName
           , "78060" // LastName
           , "44229"// Title
           , "40522" // Language
           , "43777"// BaseCurrency
           , "40584"// WebPassword
           , "44108" // ResourceType
           , "43248"// AlternateName
           , "43780"
           , "44178"// Address
           , "44184"// City
           , "44186" // Country
           , "44221" // PostalCode
           , "44214"// OfficeNumber
           , "96150"// EmailAddress
           , "44215" // OfficeNumberExt
           , "44199"// FaxNumber
           , "44212"// MobileNumber
           , "44216"// PagerNumber
           , "44204"// HomePhoneNumber
           , "43526"// TimeZone
           , "44219"// PayrollGroup
           , "44218" // PayrollCycle
           , "44182" // CertificationCycle
           , "94457"
           , "95761"    //Logins
        };

            // The loader gets the keys and the entity name and returns page content and metadata.
            // Either may be null, which is why AddRules checks both.
            var results = BusinessRulesLoaderCommand.Execute(tempPageContentAttrList, "ResourceEntity");
            // Rule registration happens here, inside AddBusinessRules, so all of these rules come
            // from one call.
            AddRules(results.PageContent, results.MetaData);
        }

        /// <summary>
        /// Metadata rules are added first, then the static ones. If pc is null, none of the static
        /// rules below are registered, including the password, approver, feature and rate rules,
        /// not just the length limits.
        /// </summary>
        void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Add Custom and ISO Rules
            if (metaData != null)
            {
                // The metadata list attaches its rules through this object's BusinessRules and
                // FieldManager.
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            // Add Static Rules
            if (pc != null)
            {
                // Each length rule takes the property, a label read from page content under that
                // field's key, and a character limit. For example, a 201-character Name breaks the
                // 200 limit.
                BusinessRules.AddRule(new StringMaxLengthRule(nameProperty, pc.GetPageContentValue("73153"), 200));
                BusinessRules.AddRule(new StringMaxLengthRule(firstNameProperty, pc.GetPageContentValue("74134"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(middleNameProperty, pc.GetPageContentValue("44211"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(lastNameProperty, pc.GetPageContentValue("78060"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(titleProperty, pc.GetPageContentValue("44229"), 255));
                // Language, base currency, country, payroll cycle and certification cycle are
                // capped at 3 characters. Time zone is capped at 4.
                BusinessRules.AddRule(new StringMaxLengthRule(languageProperty, pc.GetPageContentValue("40522"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(baseCurrencyProperty, pc.GetPageContentValue("43777"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(webPasswordProperty, pc.GetPageContentValue("40584"), 255));
                // The web password gets a second rule labelled with the same key 40584. It also
                // uses the page-content value for key 96211 and the ValidationFailed message.
                BusinessRules.AddRule(new ValidateSpecialCharRule(webPasswordProperty, pc.GetPageContentValue("40584"), pc.GetPageContentValue("96211"), CommonServices.Validator.ErrorMessage.ValidationFailed));
                // Resource type allows up to 2800 characters, the largest limit here.
                BusinessRules.AddRule(new StringMaxLengthRule(resourceTypeProperty, pc.GetPageContentValue("44108"), 2800));
                BusinessRules.AddRule(new StringMaxLengthRule(alternateNameProperty, pc.GetPageContentValue("43248"), 200));
                BusinessRules.AddRule(new StringMaxLengthRule(addressProperty, pc.GetPageContentValue("44178"), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(cityProperty, pc.GetPageContentValue("44184"), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(countryProperty, pc.GetPageContentValue("44186"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(postalCodeProperty, pc.GetPageContentValue("44221"), 20));
                BusinessRules.AddRule(new StringMaxLengthRule(officeNumberProperty, pc.GetPageContentValue("44214"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(emailAddressProperty, pc.GetPageContentValue("96150"), 100));
                BusinessRules.AddRule(new StringMaxLengthRule(officeNumberExtProperty, pc.GetPageContentValue("44215"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(faxNumberProperty, pc.GetPageContentValue("44199"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(mobileNumberProperty, pc.GetPageContentValue("44212"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(pagerNumberProperty, pc.GetPageContentValue("44216"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(homePhoneNumberProperty, pc.GetPageContentValue("44204"), 50));
                BusinessRules.AddRule(new StringMaxLengthRule(timeZoneProperty, pc.GetPageContentValue("43526"), 4));
                BusinessRules.AddRule(new StringMaxLengthRule(payrollGroupProperty, pc.GetPageContentValue("44219"), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(payrollCycleProperty, pc.GetPageContentValue("44218"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(certificationCycleProperty, pc.GetPageContentValue("44182"), 3));
                // The rules from here on check format, cross-field or cross-record conditions
                // rather than length.
                BusinessRules.AddRule(new ValidatePostalCodeRule(postalCodeProperty));
                BusinessRules.AddRule(new ValidateSameNameRule(firstNameProperty));
                // CSLA's Dependency rule reruns firstName's rules whenever middleName changes, so
                // the same-name check on firstName sees edits to any part of the name.
                BusinessRules.AddRule(new Csla.Rules.CommonRules.Dependency(middleNameProperty, firstNameProperty));
                // Same link for lastName: editing it reruns the rules on firstName, including
                // ValidateSameNameRule.
                BusinessRules.AddRule(new Csla.Rules.CommonRules.Dependency(lastNameProperty, firstNameProperty));
                BusinessRules.AddRule(new ValidateSameEmailRule(emailAddressProperty));
                // SQL login and NT login each have their own same-value rule on their own
                // property.
                BusinessRules.AddRule(new ValidateSameSqlLoginRule(loginIdProperty));
                BusinessRules.AddRule(new ValidateSameNTLoginRule(nTLoginIDProperty));
                // Accepts hours per day from 0 to 24. The error text comes from key 91198.
                BusinessRules.AddRule(new ValidateDecimalValueRule(hoursPerDayProperty, "91198", 0, 24)); // Hours per Day must be between 0 and 24.
                // Conversion to day uses message key 63061 and passes an empty string in the third
                // argument.
                BusinessRules.AddRule(new ValidateConversionToDayRule(conversionToDayProperty, "63061", string.Empty, ErrorMessage.ValidationFailed));
                BusinessRules.AddRule(new ValidateDateMandatoryRule(firstPayrollProperty, "94428"));
                // The web password carries five rules in all: required, no spaces, a general
                // password rule, plus the length and special-character rules above.
                BusinessRules.AddRule(new ValidateWebPasswordRequiredRule(webPasswordProperty));
                BusinessRules.AddRule(new ValidateWebPasswordNoSpaceRule(webPasswordProperty));
                BusinessRules.AddRule(new ValidateAltTimeApproverRule(delegateTimeApproverProperty));
                // The delegate expense approver has two rules, one comparing it with the primary
                // approver and one checking the alternate itself.
                BusinessRules.AddRule(new ValidateSamePrimaryAltExpApproverRule(delegateExpenseApproverProperty));
                BusinessRules.AddRule(new ValidateAltExpenseApproverRule(delegateExpenseApproverProperty));
                BusinessRules.AddRule(new ValidateWebPasswordRule(webPasswordProperty));
                // Takes no property, so in CSLA it is an object-level rule rather than one tied to
                // a single field.
                BusinessRules.AddRule(new ValidateFeaturesMandatoryRule());
                // The same rule type is attached to both the Features and the Roles child lists.
                BusinessRules.AddRule(new ValidateRemovedSpecialFeaturesRule(FeaturesProperty));
                BusinessRules.AddRule(new ValidateRemovedSpecialFeaturesRule(RolesProperty));
                // The Rates list gets two rules, one on effective dates and one requiring an
                // active date.
                BusinessRules.AddRule(new ValidateEffectiveDateforRateRule(RatesProperty));
                BusinessRules.AddRule(new ValidateHaveActiveDateforRateRule(RatesProperty));
            }
        }
        #endregion

        #region GetResource
        /// <summary>
        /// Gets the ResourceEntity object by ResourceId
        /// </summary>
        /// <param name="id">
        /// Id of the Resource to be searched in the Database
        /// </param>
        /// <returns>
        /// ResourceEntity object corresponding to the ResourceId passed as the parameter
        /// </returns>
        public static ResourceEntity GetResource(Guid id, bool accessCheck = false)
        {
            // accessCheck defaults to false. The portal sends CriteriaGetResource to the fetch
            // overload that takes that type.
            return DataPortal.Fetch<ResourceEntity>(new CriteriaGetResource(id, accessCheck));
        }

        /// <summary>
        /// Gets the ResourceEntity object by ResourceId
        /// </summary>
        /// <param name="resourceId">
        /// Id of the Resource to be searched in the Database
        /// </param>
        /// <returns>
        /// ResourceEntity object corresponding to the ResourceId passed as the parameter
        /// </returns>
        public static ResourceEntity GetCopyResource(Guid resourceId)
        {
            // Uses a different criteria type from GetResource, so the fetch runs through a
            // separate handler. CopyResourceValues uses this method to load the source resource.
            return DataPortal.Fetch<ResourceEntity>(new CriteriaGetCopyResource(resourceId));
        }
        #endregion
        
        #region CreateNewResource

        /// <summary>
        /// Creates a new ResourceEntity object
        /// </summary>
        /// <returns>
        /// Returns a new ResourceEntity object with initial Property values
        /// </returns>
        public static ResourceEntity NewResource()
        {
            // Gives the new resource a fresh random Guid and goes through the SingleCriteria
            // DataPortal_Create below.
            return DataPortal.Create<ResourceEntity>(new SingleCriteria<ResourceEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Creates a new ResourceEntity object with the specified Id
        /// </summary>
        /// <param name="newResourceEntityId">
        /// ResourceID of the new ResourceEntity object
        /// </param>
        /// <returns>
        /// Returns a new ResourceEntity object with initial Property values
        /// </returns>
        public static ResourceEntity NewResource(Guid newResourceEntityId)
        {
            // Same create path as the overload above, but the caller chooses the id.
            return DataPortal.Create<ResourceEntity>(new SingleCriteria<ResourceEntity, Guid>(newResourceEntityId));
        }       

        /// <summary>
        /// Creates a new ResourceEntity object from the user's Global Workgroup
        /// </summary>
        /// <param name="resId">Id for the new Resource</param>
        /// <param name="gwgid">Global Workgroup Id for copying the features</param>
        /// <returns>New ResourceEntity object</returns>
        public static ResourceEntity NewResourceFromGlobalWorkgroup(Guid resId, Guid gwgid)
        {
            // The criteria type, not the method name, decides which DataPortal_Create overload
            // runs.
            var criteria = new CriteriaCreateFromGlobalWorkgroup(resId, gwgid);
            return DataPortal.Create<ResourceEntity>(criteria);
        }

        /// <summary>
        /// Creates a new ResourceEntity object from a given Workgroup for the Global Workgroup to which the current User belongs
        /// </summary>
        /// <param name="resId">Id for the new Resource</param>
        /// <param name="wgId">Workgroup Id for defaults</param>
        /// <param name="gwgid">Global Workgroup Id for croft permissions</param>
        /// <returns>New ResourceEntity object</returns>
        public static ResourceEntity NewResourceFromWorkgroup(Guid resId, Guid wgId, Guid gwgid)
        {
            // Takes both the workgroup id and the global workgroup id, so the create handler can
            // use both.
            var criteria = new CriteriaCreateFromWorkgroup(resId, wgId, gwgid);
            return DataPortal.Create<ResourceEntity>(criteria);
        }

        /// <summary>
        /// Performs the Setup work for a new ResourceEntity object
        /// </summary>
        /// <param name="criteria">
        /// Criteria based on which a new ResourceEntity object is created
        /// </param>
        protected void DataPortal_Create(SingleCriteria<ResourceEntity, Guid> criteria)
        {
            // Identity fields are set before anything else is loaded onto the new object.
            InitializeIdentityFields();
            // The child lists must exist before the subscriptions on Features and Roles at the end
            // of this method.
            InitializeLists();            
            // LoadProperty, unlike SetProperty, runs no rules or authorisation and does not mark
            // the object dirty. The id from the criteria goes in as-is.
            LoadProperty(ResourceIdProperty, criteria.Value);
            LoadProperty(allowGapsProperty, true);
            // The default workday runs from 08:00 to 17:00, nine hours. The date part is fixed at
            // 1 January 1900.
            LoadProperty(dayStartTimeProperty, new DateTime(1900, 1, 1, 8, 0, 0));
            LoadProperty(dayEndTimeProperty, new DateTime(1900, 1, 1, 17, 0, 0));

            // Runs after the defaults are loaded, so they are already in place when tracking is
            // set up.
            SetupPropertyTracking();
            // Checks all rules once, so a new object reports broken rules, such as a missing
            // password or features, before anyone edits it.
            BusinessRules.CheckRules();

            // set up collection changed events so that we can package up the added/removed features before saving
            Features.CollectionChanged += Features_CollectionChanged;
            // These subscriptions are made in this create path only.
            Roles.CollectionChanged += Roles_CollectionChanged;
        }

        #endregion

        #region SavePassword
        /// <summary>
        /// Uses Create rather than Update. The matching handler writes a reset row and loads
        /// nothing, so the returned entity carries no resource data.
        /// </summary>
        public static ResourceEntity ResetPassword(Guid resourceId, string password, Guid tokenId)
        {
            ForgotPasswordCriteria criteria = new ForgotPasswordCriteria(resourceId, password, tokenId);
            return DataPortal.Create<ResourceEntity>(criteria);
        }

        /// <summary>
        /// A fetch by token id alone; the resource id is not passed.
        /// </summary>
        public static ResourceEntity GetForgotPasswordData(Guid tokenId)
        {
            var criteria = new TemporaryPasswordCriteria(tokenId);
            return DataPortal.Fetch<ResourceEntity>(criteria);
        }

        /// <summary>
        /// Writes the password value it is given straight into Resources.WebPassword through the
        /// handler below.
        /// </summary>
        public static ResourceEntity UpdatePassword(Guid resourceId, string password)
        {
            var criteria = new UpdatePasswordCriteria(resourceId, password);
            return DataPortal.Create<ResourceEntity>(criteria);
        }

        /// <summary>
        /// value becomes the resource's ResetPwd flag; the handler may archive the current password
        /// first.
        /// </summary>
        public static ResourceEntity SetForgotPassword(Guid resourceId, bool value)
        {
            var criteria = new SetForgotPasswordCriteria(resourceId, value);
            return DataPortal.Create<ResourceEntity>(criteria);
        }

        /// <summary>
        /// Deletes any existing reset row for the resource, then inserts the new token in the same
        /// batch, which leaves at most one row per resource from this path.
        /// </summary>
        protected void DataPortal_Create(ForgotPasswordCriteria criteria)
        {
            SqlDatabase dataBaseConnection = CPUtilities.CreateDatabase();
            string queryString = @"DELETE ForgotPassword WHERE Id = @ResourceId
                          INSERT INTO ForgotPassword(TokenId, Id, TemporaryWebPassword, ExpiresOn) VALUES (@TokenId, @ResourceId, @TemporaryWebPassword, @ExpiresOn)";
            // The using block closes the connection even if the command throws.
            using (SqlConnection connection = (SqlConnection)dataBaseConnection.CreateConnection())
            {
                connection.Open();
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dataBaseConnection, queryString))
                {
                    dbCommand.Connection = connection;
                    dataBaseConnection.AddInParameter(dbCommand, "@TokenId", DbType.Guid, criteria.TokenId);
                    dataBaseConnection.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    dataBaseConnection.AddInParameter(dbCommand, "@TemporaryWebPassword", DbType.String, criteria.Password);
                    // Expiry is one day after the server's local clock. A request at 10:00 expires
                    // at 10:00 the next day.
                    dataBaseConnection.AddInParameter(dbCommand, "@ExpiresOn", DbType.DateTime, DateTime.Now.AddDays(1));
                    dbCommand.ExecuteNonQuery();
                }
            }
        }



        /// <summary>
        /// Updates one column by resource id. If no row matches, nothing changes and no error is
        /// raised here.
        /// </summary>
        protected void DataPortal_Create(UpdatePasswordCriteria criteria)
        {
            SqlDatabase dataBaseConnection = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)dataBaseConnection.CreateConnection())
            {
                connection.Open();
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dataBaseConnection, "UPDATE Resources SET WebPassword = @WebPassword WHERE ResourceId = @ResourceId"))
                {
                    dbCommand.Connection = connection;
                    dataBaseConnection.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    dataBaseConnection.AddInParameter(dbCommand, "@WebPassword", DbType.String, criteria.Password);                    
                    dbCommand.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Archives the current password into PrevPassword, then sets ResetPwd to the requested
        /// value.
        /// </summary>
        protected void DataPortal_Create(SetForgotPasswordCriteria criteria)
        {
            SqlDatabase dataBaseConnection = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)dataBaseConnection.CreateConnection())
            {
                connection.Open();
                // The insert is skipped if ResetPwd is already 1, or if ResetPwd is 0 and
                // PrevPassword already has a row for this resource with the same password. For
                // example, with the flag at 0 and no matching archived row, the password is copied
                // with the current time, then the flag is set. The archived Name is the id text
                // wrapped in braces.
                const string queryString = @"
                    IF NOT EXISTS (SELECT TOP 1 1 
                            FROM PrevPassword pp WITH (NOLOCK)
                            INNER JOIN Resources r WITH (NOLOCK)
                            ON r.ResourceId = pp.Name AND r.WebPassword = pp.WebPassword
                            WHERE pp.Name = @ResourceId AND r.ResetPwd = 0x0
                            UNION ALL
                            SELECT TOP 1 1 
                            FROM Resources r WITH (NOLOCK)
                            WHERE r.ResourceId = @ResourceId AND r.ResetPwd = 0x1
                        )
                    BEGIN
                        INSERT INTO PrevPassword(Name, WebPassword, CreatedOn) 
                        SELECT '{' + CONVERT(VARCHAR(36), @ResourceId) + '}', webPassword, GetDate()	
                        FROM Resources r WITH (NOLOCK)
                        WHERE r.ResourceId = @ResourceId
                    END

                    UPDATE Resources SET ResetPwd = @ResetPwd WHERE ResourceId = @ResourceId
                ";

                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dataBaseConnection, queryString))
                {
                    dbCommand.Connection = connection;
                    dataBaseConnection.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    // DbType.Boolean goes to SQL Server as a bit, which is compared with 0x0 and
                    // 0x1 in the batch.
                    dataBaseConnection.AddInParameter(dbCommand, "@ResetPwd", DbType.Boolean, criteria.Value);
                    dbCommand.ExecuteNonQuery();
                }
            }
        }
        #endregion

        #region Delete Resource
        /// <summary>
        /// Deletes a ResourceEntity object from the database persistent store
        /// </summary>
        /// <param name="id">
        /// Contains the Primary Key of the ResourceEntity object to be deleted
        /// </param>
        public static void DeleteResource(Guid id)
        {
            // Passes the id in a SingleCriteria, so the portal calls the delete handler that takes
            // that type.
            DataPortal.Delete<ResourceEntity>(new SingleCriteria<ResourceEntity, Guid>(id));
        }
        #endregion Delete Resource
        
        /// <summary>
        /// Initializes child lists
        /// </summary>
        protected void InitializeLists()
        {
            // Loads a new empty list into each of the seven child properties, replacing whatever
            // was loaded before.
            LoadProperty(FunctionsProperty, FunctionEntityList.NewList());
            LoadProperty(QualificationsProperty, QualificationEntityList.NewList());
            LoadProperty(RatesProperty, RateEntityList.NewList());
            LoadProperty(RolesProperty, RoleEntityList.NewList());
            LoadProperty(FeaturesProperty, FeatureEntityList.NewList());
            LoadProperty(WorkgroupAccessProperty, WorkgroupAccessEntityList.NewList());
            LoadProperty(BillingOfficeAccessProperty, BillingOfficeAccessEntityList.NewList());
        }

        /// <summary>
        /// Gets the Lazy-Loaded list of teamFolders
        /// </summary>
        public TeamFolderEntityList TeamFolders
        {
            get
            {
                // The field does not exist until the first read, so the database is queried only
                // on first access. Later reads return the cached list without reloading.
                if (!FieldManager.FieldExists(TeamFoldersProperty))
                {                    
                    // Folders are looked up by the entity code "RES" and this resource's id.
                    // ReadProperty skips read authorisation on the id.
                    LoadProperty(TeamFoldersProperty, TeamFolderEntityList.GetTeamFoldersByEntity("RES", this.ReadProperty(ResourceIdProperty)));
                    // Raises a change notification so bound views learn that the list has just
                    // been filled.
                    OnPropertyChanged(TeamFoldersProperty);
                }
                // GetProperty, unlike ReadProperty, applies CSLA read authorisation to the folder
                // list.
                return GetProperty(TeamFoldersProperty);
            }
        }

        #region GetCopyResource

        /// <summary>
        /// Copies the values from the existing resource
        /// </summary>
        /// <param name="sCopyResourceId">Resource taken for reference</param>
        /// <param name="resourceInformation">Resource Information</param>
        /// <param name="userManagedInformation">User Managed Information</param>
        /// <param name="payrollInfromation">Payroll Information</param>
        /// <param name="confidential">Confidential</param>
        /// <param name="qualifications">Qualifications</param>
        /// <param name="securityAccess">Security Access</param>
        /// <param name="organizational">Organizational</param>
        /// <param name="_UDFSection">_UDFSection</param>
        /// <returns></returns>
        public ResourceEntity CopyResourceValues(Guid sCopyResourceId, bool resourceInformation, bool userManagedInformation, bool payrollInfromation, bool confidential, bool qualifications, bool securityAccess, bool organizational, bool _UDFSection)
        {
            // The eight flags choose which sections are copied. The source resource is fetched in
            // full through GetCopyResource, and CopyValues then writes the selected sections onto
            // this instance, which is returned for chaining rather than a new object.
            CriteriaCopyResource criteria = new CriteriaCopyResource(sCopyResourceId, resourceInformation, userManagedInformation, payrollInfromation, confidential, qualifications, securityAccess, organizational, _UDFSection);
            ResourceEntity copiedResource = GetCopyResource(sCopyResourceId);
            CopyValues(criteria, copiedResource);
            return this;
        }
        #endregion
    }
}
