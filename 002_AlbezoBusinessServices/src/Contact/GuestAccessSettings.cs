/*
 * Loads one set of guest-access options from the GuestAccessSettings table and attaches validation
 * rules to it. A caller gets it through GetGuestAccessSettings, which the CSLA data portal routes
 * to the parameterless DataPortal_Fetch. That method runs one SELECT joined to Resources, copies
 * the first row into the registered properties through Fetch, and then checks the rules. The rules
 * come from AddBusinessRules, which asks BusinessRulesLoaderCommand for page content and metadata
 * and passes both to AddRules. Every property is backed by a static PropertyInfo field, so its
 * value lives in the CSLA field manager rather than in an instance field.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using System.Text;
using Csla;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using Csla.Core;

namespace Albezo.BusinessServices.Contact {
    /// <summary>
    /// Marked serializable because the CSLA data portal and CSLA cloning serialize business
    /// objects.
    /// </summary>
    [Serializable()]
    public class GuestAccessSettings : CPBusinessBase<GuestAccessSettings> {
        #region Business Methods

        /// <summary>
        /// CSLA calls this to build the rule set. The base rules are added first, then the rules
        /// this type takes from stored page content and metadata.
        /// </summary>
        protected override void AddBusinessRules() {
            base.AddBusinessRules();
            // These two values are the loader's first argument, so the page content it returns
            // depends on them.
            var pageContent = new MobileList<String> { "99999", "99998" };

            var loader = BusinessRulesLoaderCommand.Execute(pageContent, CPResourceLists.GetSystemCode);

            // Either result may be null. AddRules checks each one separately, so a missing result
            // drops only its own rules.
            AddRules(loader.PageContent, loader.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData) {
            if (metaData != null) {
                // Metadata rules are registered against this object's BusinessRules and
                // FieldManager, so they attach to the fields this object registers.
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
            if (pc != null) {
                // Caps WelcomeMsg at 255 characters and passes the text stored under the key
                // X-WelcomeMsg as the rule's second argument. For example, a 300-character message
                // breaks this rule when rules are checked, while one of exactly 255 passes.
                BusinessRules.AddRule(new StringMaxLengthRule(WelcomeMsgProperty, pc.GetPageContentValue("X-WelcomeMsg"), 255));
            }
        }

        /// <summary>
        /// Each property pairs a static PropertyInfo, registered once for the type, with accessors
        /// that go through GetProperty and SetProperty. Ordinary reads and writes therefore pass
        /// through CSLA's authorization and rule handling, while Fetch skips them by using
        /// LoadProperty.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> GuestAccessSettingsIdProperty = RegisterProperty<System.Guid>(p => p.GuestAccessSettingsId);
        public System.Guid GuestAccessSettingsId {
            get { return GetProperty(GuestAccessSettingsIdProperty); }
            set { SetProperty(GuestAccessSettingsIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnabledProperty = RegisterProperty<bool>(p => p.Enabled);
        public bool Enabled {
            get { return GetProperty(EnabledProperty); }
            set { SetProperty(EnabledProperty, value); }
        }

        public static readonly PropertyInfo<bool> RequireApprovalProperty = RegisterProperty<bool>(p => p.RequireApproval);
        public bool RequireApproval {
            get { return GetProperty(RequireApprovalProperty); }
            set { SetProperty(RequireApprovalProperty, value); }
        }

        /// <summary>
        /// Nullable Guid and int properties hold null when the matching column is NULL, which is
        /// why Fetch reads them with the nullable reader methods.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<System.Guid>> NewEmailIdProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.NewEmailId);
        public System.Nullable<System.Guid> NewEmailId {
            get { return GetProperty(NewEmailIdProperty); }
            set { SetProperty(NewEmailIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> NoDirectoryAccessProperty = RegisterProperty<bool>(p => p.NoDirectoryAccess);
        public bool NoDirectoryAccess {
            get { return GetProperty(NoDirectoryAccessProperty); }
            set { SetProperty(NoDirectoryAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> SponsorPageAccessProperty = RegisterProperty<bool>(p => p.SponsorPageAccess);
        public bool SponsorPageAccess {
            get { return GetProperty(SponsorPageAccessProperty); }
            set { SetProperty(SponsorPageAccessProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<int>> MaximumPageAccessProperty = RegisterProperty<System.Nullable<int>>(p => p.MaximumPageAccess);
        public System.Nullable<int> MaximumPageAccess {
            get { return GetProperty(MaximumPageAccessProperty); }
            set { SetProperty(MaximumPageAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> EntireDirectoryAccessProperty = RegisterProperty<bool>(p => p.EntireDirectoryAccess);
        public bool EntireDirectoryAccess {
            get { return GetProperty(EntireDirectoryAccessProperty); }
            set { SetProperty(EntireDirectoryAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> SendClosingEmailProperty = RegisterProperty<bool>(p => p.SendClosingEmail);
        public bool SendClosingEmail {
            get { return GetProperty(SendClosingEmailProperty); }
            set { SetProperty(SendClosingEmailProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<System.Guid>> ClosingEmailIdProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.ClosingEmailId);
        public System.Nullable<System.Guid> ClosingEmailId {
            get { return GetProperty(ClosingEmailIdProperty); }
            set { SetProperty(ClosingEmailIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<int>> RemindSponsorDaysProperty = RegisterProperty<System.Nullable<int>>(p => p.RemindSponsorDays);
        public System.Nullable<int> RemindSponsorDays {
            get { return GetProperty(RemindSponsorDaysProperty); }
            set { SetProperty(RemindSponsorDaysProperty, value); }
        }

        public static readonly PropertyInfo<bool> MaximumAccessProperty = RegisterProperty<bool>(p => p.MaximumAccess);
        public bool MaximumAccess {
            get { return GetProperty(MaximumAccessProperty); }
            set { SetProperty(MaximumAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> RemindSponsorProperty = RegisterProperty<bool>(p => p.RemindSponsor);
        public bool RemindSponsor {
            get { return GetProperty(RemindSponsorProperty); }
            set { SetProperty(RemindSponsorProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<System.Guid>> RemindSponsorEmailProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.RemindSponsorEmail);
        public System.Nullable<System.Guid> RemindSponsorEmail {
            get { return GetProperty(RemindSponsorEmailProperty); }
            set { SetProperty(RemindSponsorEmailProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<int>> GuestExpiryDaysProperty = RegisterProperty<System.Nullable<int>>(p => p.GuestExpiryDays);
        public System.Nullable<int> GuestExpiryDays {
            get { return GetProperty(GuestExpiryDaysProperty); }
            set { SetProperty(GuestExpiryDaysProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<int>> InactiveDaysProperty = RegisterProperty<System.Nullable<int>>(p => p.InactiveDays);
        public System.Nullable<int> InactiveDays {
            get { return GetProperty(InactiveDaysProperty); }
            set { SetProperty(InactiveDaysProperty, value); }
        }

        public static readonly PropertyInfo<string> WelcomeMsgProperty = RegisterProperty<string>(p => p.WelcomeMsg);
        public string WelcomeMsg {
            get { return GetProperty(WelcomeMsgProperty); }
            set { SetProperty(WelcomeMsgProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<System.Guid>> PasswordEmailIdProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.PasswordEmailId);
        public System.Nullable<System.Guid> PasswordEmailId {
            get { return GetProperty(PasswordEmailIdProperty); }
            set { SetProperty(PasswordEmailIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<System.Guid>> RejectedEmailIdProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.RejectedEmailId);
        public System.Nullable<System.Guid> RejectedEmailId {
            get { return GetProperty(RejectedEmailIdProperty); }
            set { SetProperty(RejectedEmailIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<System.Guid>> ApprovedEmailIdProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.ApprovedEmailId);
        public System.Nullable<System.Guid> ApprovedEmailId {
            get { return GetProperty(ApprovedEmailIdProperty); }
            set { SetProperty(ApprovedEmailIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Nullable<System.Guid>> DeletedEmailIdProperty = RegisterProperty<System.Nullable<System.Guid>>(p => p.DeletedEmailId);
        public System.Nullable<System.Guid> DeletedEmailId {
            get { return GetProperty(DeletedEmailIdProperty); }
            set { SetProperty(DeletedEmailIdProperty, value); }
        }

        public static readonly PropertyInfo<Csla.SmartDate> UpdatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.UpdatedOn);
        public Csla.SmartDate UpdatedOn {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// Combines the nullable updater id with the name and alternate name that the Resources
        /// join in DataPortal_Fetch returns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> UpdatedByProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(p => p.UpdatedBy);
        public IdentityField<System.Nullable<System.Guid>> UpdatedBy {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        #endregion Business Methods

        #region Factory Methods

        public GuestAccessSettings() {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// DataPortal.Fetch with no criteria is dispatched to the parameterless DataPortal_Fetch
        /// below. When that method finds no row and throws RecordNotFoundException, this call
        /// fails.
        /// </summary>
        public static GuestAccessSettings GetGuestAccessSettings() {
            return DataPortal.Fetch<GuestAccessSettings>();
        }

        #endregion Factory Methods

        #region Data Access

        /// <summary>
        /// Used by BO tool to clear all reference type properties before CSLA copy 
        /// deep clones the object to be saved. This prevents the possibility of 
        /// having multiple instances of common reference types after save. A good
        /// example of this is lookups lists, a child object (A) will get the global
        /// list (1) on deserialization, after this the global list will get zeroed
        /// out because the global list is not a dirty child object and will not 
        /// get updated during save. If we did not do the following you would end
        /// up with A having a list instance (2) that no longer exists.
        /// </summary>
        protected void InitializeReferenceTypeProperties() {
            InitializeIdentityFields();
        }

        /// <summary>
        /// Initializes local copies of all lists that maybe passed down to children.
        /// </summary>
        protected void InitializeLists() {

        }

        /// <summary>
        /// Creates a new BO from the database.
        /// </summary>
        protected void DataPortal_Fetch() {
            // Runs first so that identity fields are reset before any column is loaded into them.
            InitializeReferenceTypeProperties();

            var db = CPUtilities.CreateDatabase();

            // The query has no WHERE clause, so it selects every settings row. Only the first row
            // the reader returns is used.
            var sqlCommand = new StringBuilder(256);
            sqlCommand.Append("SELECT GAS.*, ");
            sqlCommand.Append("       UB.Name UpdatedByName, ");
            sqlCommand.Append("       UB.AlternateName UpdatedByAlternateName ");
            sqlCommand.Append("FROM   dbo.GuestAccessSettings GAS WITH (NOLOCK) ");
            // The left outer join keeps the settings row when UpdatedBy is NULL or matches no
            // Resources row. In that case UpdatedByName and UpdatedByAlternateName come back NULL.
            sqlCommand.Append("       LEFT OUTER JOIN Resources UB WITH (NOLOCK) ");
            sqlCommand.Append("         ON GAS.UpdatedBy = UB.ResourceId");

            // Both using blocks dispose the command and the reader, including when Fetch or the
            // throw leaves early.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString())) {
                using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd))) {
                    if (reader.Read()) {
                        Fetch(reader);
                    } else {
                        // An empty result is treated as an error here; no default object is built.
                        throw new RecordNotFoundException();
                    }
                }
            }
            // LoadProperty does not run rules, so they are checked once after every value is in
            // place. A broken rule, such as an over-long WelcomeMsg, is recorded on the object and
            // is not thrown.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps one reader row to the properties by column name. The names must match the GAS.*
        /// columns and the two aliases in the SELECT. LoadProperty sets each value without running
        /// rules or marking the object changed.
        /// </summary>
        private void Fetch(CPSafeDataReader reader) {
            LoadProperty(GuestAccessSettingsIdProperty, reader.GetGuid("GuestAccessSettingsId"));
            LoadProperty(EnabledProperty, reader.GetBoolean("Enabled"));
            LoadProperty(RequireApprovalProperty, reader.GetBoolean("RequireApproval"));
            // Columns that can be NULL are read with the nullable getters. The id and the bool
            // columns use the plain getters, which expect a value to be present.
            LoadProperty(NewEmailIdProperty, reader.GetNullableGuid("NewEmailId"));
            LoadProperty(NoDirectoryAccessProperty, reader.GetBoolean("NoDirectoryAccess"));
            LoadProperty(SponsorPageAccessProperty, reader.GetBoolean("SponsorPageAccess"));
            LoadProperty(MaximumPageAccessProperty, reader.GetNullableInt32("MaximumPageAccess"));
            LoadProperty(EntireDirectoryAccessProperty, reader.GetBoolean("EntireDirectoryAccess"));
            LoadProperty(SendClosingEmailProperty, reader.GetBoolean("SendClosingEmail"));
            LoadProperty(ClosingEmailIdProperty, reader.GetNullableGuid("ClosingEmailId"));
            LoadProperty(RemindSponsorDaysProperty, reader.GetNullableInt32("RemindSponsorDays"));
            LoadProperty(MaximumAccessProperty, reader.GetBoolean("MaximumAccess"));
            LoadProperty(RemindSponsorProperty, reader.GetBoolean("RemindSponsor"));
            LoadProperty(RemindSponsorEmailProperty, reader.GetNullableGuid("RemindSponsorEmail"));
            LoadProperty(GuestExpiryDaysProperty, reader.GetNullableInt32("GuestExpiryDays"));
            LoadProperty(InactiveDaysProperty, reader.GetNullableInt32("InactiveDays"));
            LoadProperty(WelcomeMsgProperty, reader.GetString("WelcomeMsg"));
            LoadProperty(PasswordEmailIdProperty, reader.GetNullableGuid("PasswordEmailId"));
            LoadProperty(RejectedEmailIdProperty, reader.GetNullableGuid("RejectedEmailId"));
            LoadProperty(ApprovedEmailIdProperty, reader.GetNullableGuid("ApprovedEmailId"));
            LoadProperty(DeletedEmailIdProperty, reader.GetNullableGuid("DeletedEmailId"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            // Builds the identity field from three columns: the id and the two name aliases from
            // the join.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
        }

        #endregion Data Access
    }
}
