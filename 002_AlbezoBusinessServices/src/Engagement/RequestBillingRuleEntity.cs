/*
 * Represents one request billing rule of an engagement as a CSLA business object that loads from a
 * data reader and writes itself back with hand-built SQL. The parent engagement creates or fetches
 * it through the child data portal methods, and the public static methods go through the root data
 * portal. Validation rules come from metadata and page content fetched when the rules are first
 * set up, plus one private rule about fixed-fee selection. Insert, update and delete run on the
 * caller's transaction, stamp the logged-in user, and read customer and engagement ids from the
 * grandparent `EngagementEntity`. After create or fetch, the current RequestType is recorded in
 * `OriginalValues` before rules are checked.
 */
using System;
using System.Data.Common;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared;
using System.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Engagement
{
    #region EngRequestBillingRule

    /// <summary>
    /// A request billing rule of an engagement
    /// </summary>
    [Serializable()]
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    public class RequestBillingRuleEntity : CPBusinessBase<RequestBillingRuleEntity>, IPropertyTracking, IMetadata
    {

        #region MetaData

        /// <summary>
        /// Metadata for the EngRequestBillingRule
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                // A new cache object is built on every read of this property, and the lookup key
                // is the literal type name rather than `GetType()`, so a subclass would still get
                // this entity's metadata.
                MetadataCache cache = new MetadataCache();
                return cache.Get("RequestBillingRuleEntity");
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Primary key of the row. The UPDATE and soft-delete statements match on it, and
        /// `AddRules` attaches a required-Guid rule to it.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> EngRequestBillingRuleIdProperty = RegisterProperty(p => p.EngRequestBillingRuleId);
        public System.Guid EngRequestBillingRuleId
        {
            get
            {
                return GetProperty(EngRequestBillingRuleIdProperty);
            }
            set
            {
                SetProperty(EngRequestBillingRuleIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the RequestType of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.String>> RequestTypeProperty = RegisterProperty(p => p.RequestType);
        /// <summary>
        /// Code-style identity field loaded with `GetCodeField`. Its `DBValue` is written as
        /// `AnsiString`, and it is the only property whose starting value `SetupPropertyTracking`
        /// records.
        /// </summary>
        public IdentityField<System.String> RequestType
        {
            get
            {
                return GetProperty(RequestTypeProperty);
            }
            set
            {
                SetProperty(RequestTypeProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the RequestBillingType of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Int16>> RequestBillingTypeProperty = RegisterProperty(p => p.RequestBillingType);
        /// <summary>
        /// Held as `Int16`, but read from the reader with `GetByte` and written as `DbType.Byte`,
        /// so stored values stay within 0–255. An id of 4 is the case that `ForceFixedFeeSelection`
        /// checks.
        /// </summary>
        public IdentityField<System.Int16> RequestBillingType
        {
            get
            {
                return GetProperty(RequestBillingTypeProperty);
            }
            set
            {
                SetProperty(RequestBillingTypeProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the BillingRoleId of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> BillingRoleIdProperty = RegisterProperty(p => p.BillingRoleId);
        /// <summary>
        /// Nullable reference loaded with `GetNullableIdentityField`. Its `DBValue` is sent for
        /// both insert and update.
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> BillingRoleId
        {
            get
            {
                return GetProperty(BillingRoleIdProperty);
            }
            set
            {
                SetProperty(BillingRoleIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the FixedFeeId of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> FixedFeeIdProperty = RegisterProperty(p => p.FixedFeeId);
        /// <summary>
        /// Nullable fixed fee reference. `ForceFixedFeeSelection` treats a null id and `Guid.Empty`
        /// alike, because both give `Guid.Empty` through `GetValueOrDefault`.
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> FixedFeeId
        {
            get
            {
                return GetProperty(FixedFeeIdProperty);
            }
            set
            {
                SetProperty(FixedFeeIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the AvailToGuest of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> AvailToGuestProperty = RegisterProperty(p => p.AvailToGuest);
        public System.Boolean AvailToGuest
        {
            get
            {
                return GetProperty(AvailToGuestProperty);
            }
            set
            {
                SetProperty(AvailToGuestProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the SLARequiredToGuest of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> SLARequiredToGuestProperty = RegisterProperty(p => p.SLARequiredToGuest);
        public System.Boolean SLARequiredToGuest
        {
            get
            {
                return GetProperty(SLARequiredToGuestProperty);
            }
            set
            {
                SetProperty(SLARequiredToGuestProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the TrackSLA of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> TrackSLAProperty = RegisterProperty(p => p.TrackSLA);
        public System.Boolean TrackSLA
        {
            get
            {
                return GetProperty(TrackSLAProperty);
            }
            set
            {
                SetProperty(TrackSLAProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the CreatedOn of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty(p => p.CreatedOn);
        /// <summary>
        /// Loaded only from the reader. INSERT fills the column with the server's `GetDate()`, so a
        /// value set here in memory is not written.
        /// </summary>
        public SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
            set
            {
                SetProperty(CreatedOnProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the CreatedBy of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty(p => p.CreatedBy);
        /// <summary>
        /// Replaced in `Child_Insert` with the logged-in user before the row is written. UPDATE
        /// does not touch this column.
        /// </summary>
        public IdentityField<System.Guid> CreatedBy
        {
            get
            {
                return GetProperty(CreatedByProperty);
            }
            set
            {
                SetProperty(CreatedByProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the UpdatedOn of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty(p => p.UpdatedOn);
        /// <summary>
        /// Loaded only from the reader. Both INSERT and UPDATE set the column with the server's
        /// `GetDate()` instead of this value.
        /// </summary>
        public SmartDate UpdatedOn
        {
            get
            {
                return GetProperty(UpdatedOnProperty);
            }
            set
            {
                SetProperty(UpdatedOnProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the UpdatedBy of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> UpdatedByProperty = RegisterProperty(p => p.UpdatedBy);
        /// <summary>
        /// Overwritten with the logged-in user at the start of `Child_Insert`, `Child_Update` and
        /// `Child_DeleteSelf`, so any earlier value is discarded on save.
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> UpdatedBy
        {
            get
            {
                return GetProperty(UpdatedByProperty);
            }
            set
            {
                SetProperty(UpdatedByProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the Deleted of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> DeletedProperty = RegisterProperty(p => p.Deleted);
        /// <summary>
        /// Soft-delete flag. Insert and update write the in-memory value, while `Child_DeleteSelf`
        /// sets the column to 1 directly in SQL.
        /// </summary>
        public System.Boolean Deleted
        {
            get
            {
                return GetProperty(DeletedProperty);
            }
            set
            {
                SetProperty(DeletedProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the AvailToEnterprise of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> AvailToEnterpriseProperty = RegisterProperty(p => p.AvailToEnterprise);
        public System.Boolean AvailToEnterprise
        {
            get
            {
                return GetProperty(AvailToEnterpriseProperty);
            }
            set
            {
                SetProperty(AvailToEnterpriseProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the SLARequiredToEnterprise of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> SLARequiredToEnterpriseProperty = RegisterProperty(p => p.SLARequiredToEnterprise);
        public System.Boolean SLARequiredToEnterprise
        {
            get
            {
                return GetProperty(SLARequiredToEnterpriseProperty);
            }
            set
            {
                SetProperty(SLARequiredToEnterpriseProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the UpdatedBillingType of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> UpdatedBillingTypeProperty = RegisterProperty(p => p.UpdatedBillingType);
        public System.Boolean UpdatedBillingType
        {
            get
            {
                return GetProperty(UpdatedBillingTypeProperty);
            }
            set
            {
                SetProperty(UpdatedBillingTypeProperty, value);
            }
        }

        /// <summary>
        /// Gets the EngForceFixedFeeSelection of the EngRequestBillingRule Entity
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> EngForceFixedFeeSelectionProperty = RegisterProperty(p => p.EngForceFixedFeeSelection);
        /// <summary>
        /// Read-only here and loaded only in `Fetch`, and neither INSERT nor UPDATE writes it. An
        /// object from `Child_Create` keeps the default `false`, so the fixed-fee rule does not
        /// fire for it.
        /// </summary>
        public System.Boolean EngForceFixedFeeSelection
        {
            get
            {
                return GetProperty(EngForceFixedFeeSelectionProperty);
            }
        }

        public static readonly PropertyInfo<System.Boolean> RequestTypeCanChangeProperty = RegisterProperty(p => p.RequestTypeCanChange);
        /// <summary>
        /// Read-only flag that `InitializeLists` sets to true on create and fetch. It is neither
        /// read from nor written to the database.
        /// </summary>
        public System.Boolean RequestTypeCanChange
        {
            get
            {
                return GetProperty(RequestTypeCanChangeProperty);
            }
        }
        #endregion
        #region Business Rules

        /// <summary>
        /// The base rules are added first. The page-content key list and the type name are then
        /// passed to a loader command, which returns both the page content and the metadata used by
        /// `AddRules`.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // The same key the fixed-fee rule later looks up for its error message.
            var list = new MobileList<string>() { "99473" };
            var command = BusinessRulesLoaderCommand.Execute(list, "RequestBillingRuleEntity");
            AddRules(command.PageContent, command.MetaData);
        }

        /// <summary>
        /// Each source is optional. Null metadata skips the metadata-driven rules, and null page
        /// content skips only the required-Id rule.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if ((metaData != null))
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.ForObjectMetadata);

            }
            if ((pc != null))
            {
                // The required-Guid rule takes its message text from the page-content entry
                // `X-EngRequestBillingRuleId` and is given the codes shown, so it can only be
                // added when page content was loaded.
                this.BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.GuidRequiredRule(EngRequestBillingRuleIdProperty, pc.GetPageContentValue("X-EngRequestBillingRuleId"), "60055", -9));
            }
            // Added even when page content is null, because the rule fetches its own message when
            // it runs.
            this.BusinessRules.AddRule(new ForceFixedFeeSelection(String.Empty, -9));
        }

        /// <summary>
        /// Cross-property rule: a fixed fee must be chosen when the engagement forces fixed-fee
        /// selection and the billing type id is 4.
        /// </summary>
        private class ForceFixedFeeSelection : CPBusinessRule
        {
            public string Format { get; private set; }

            /// <summary>
            /// No property is passed to the base rule, and at its one call site `fieldCaption` is
            /// empty.
            /// </summary>
            public ForceFixedFeeSelection(string fieldCaption, int apiErrorCode)
                : base(null, string.Empty, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// All three conditions must hold for an error. For example,
            /// `EngForceFixedFeeSelection` true, `RequestBillingType.Id` 4 and `FixedFeeId.Id` null
            /// gives an error. The same case with billing type 3, or with a non-empty fee id, adds
            /// nothing.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var item = (RequestBillingRuleEntity)context.Target;
                if (item.EngForceFixedFeeSelection)
                {
                    // The cast to `short` is needed because `Equals` on an `Int16` with a boxed
                    // `int` 4 returns false.
                    if (item.RequestBillingType.Id.Equals((short)4))
                    {
                        if (item.FixedFeeId.Id.GetValueOrDefault().Equals(Guid.Empty))
                        {
                            // The message is loaded from page content each time the rule fails,
                            // rather than reusing the list loaded in `AddBusinessRules`.
                            PageContentNameValueList pc = PageContentNameValueList.GetStrings(new string[] { "99473" });
                            var errorMessage = pc.GetPageContentValue("99473");
                            context.AddErrorResult(errorMessage);
                        }
                    }
                }
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Explicit constructor
        /// </summary>
        public RequestBillingRuleEntity()
        {
            // CSLA then ignores `IEditableObject` calls from data binding (BeginEdit, CancelEdit,
            // EndEdit), so binding does not add or undo edit levels on this object.
            this.DisableIEditableObject = true;
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Fetches a child RequestBillingRuleEntity from the data reader
        /// </summary>
        /// <param name="reader"></param>
        internal static RequestBillingRuleEntity NewRequestBillingRuleEntity(EngagementEntity parent)
        {
            // Runs `Child_Create` through the child data portal. The parent engagement is wrapped
            // as criteria, but `Child_Create` does not read it.
            return DataPortal.CreateChild<RequestBillingRuleEntity>(new SingleCriteria<RequestBillingRuleEntity, EngagementEntity>(parent));
        }

        internal static RequestBillingRuleEntity GetItem(CPSafeDataReader reader)
        {
            // The reader must already be on the row to load, because `Child_Fetch` reads columns
            // from the current record.
            return DataPortal.FetchChild<RequestBillingRuleEntity>(reader);
        }

        /// <summary>
        /// Creates a new RequestBillingRuleEntity
        /// </summary>
        /// <returns></returns>
        public static RequestBillingRuleEntity NewBillingRule()
        {
            // Root creation with a freshly generated Guid as criteria, unlike
            // `NewRequestBillingRuleEntity`, which uses the child portal and the parent as
            // criteria.
            return DataPortal.Create<RequestBillingRuleEntity>(new SingleCriteria<RequestBillingRuleEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Creates new RequestBillingRuleEntity
        /// </summary>
        /// <param name="newBillingRuleEntityId"></param>
        /// <returns></returns>
        public static RequestBillingRuleEntity NewBillingRule(Guid newBillingRuleEntityId)
        {
            // Same as the overload above, but the caller supplies the Guid used as criteria.
            return DataPortal.Create<RequestBillingRuleEntity>(new SingleCriteria<RequestBillingRuleEntity, Guid>(newBillingRuleEntityId));
        }

        /// <summary>
        /// Gets the RequestBillingRuleEntity
        /// </summary>
        /// <param name="id">Id of the RequestBillingRuleEntity</param>
        /// <returns></returns>
        public static RequestBillingRuleEntity GetBillingRule(Guid id)
        {
            // Root fetch by id through the data portal, not through the child `Child_Fetch` path
            // that takes a reader.
            return DataPortal.Fetch<RequestBillingRuleEntity>(new SingleCriteria<RequestBillingRuleEntity, Guid>(id));
        }

        /// <summary>
        /// Delete the RequestBillingRuleEntity
        /// </summary>
        /// <param name="id">Id of the RequestBillingRuleEntity</param>
        public static void DeleteBillingRule(Guid id)
        {
            // Root delete by id through the data portal. The child path, `Child_DeleteSelf`,
            // instead soft-deletes within the parent's transaction.
            DataPortal.Delete<RequestBillingRuleEntity>(new SingleCriteria<RequestBillingRuleEntity, Guid>(id));
        }

        /// <summary>
        /// Shared by `Child_Create` and `Child_Fetch` so that both paths start with
        /// `RequestTypeCanChange` true. `LoadProperty` sets it without running rules or marking the
        /// object dirty.
        /// </summary>
        protected void InitializeLists()
        {
            this.LoadProperty(RequestTypeCanChangeProperty, true);
        }

        /// <summary>
        /// Called by the DataPortal, creates a new RequestBillingRuleEntity
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<RequestBillingRuleEntity, EngagementEntity> criteria)
        {
            // Identity fields are initialized before anything reads them. Tracking then captures
            // the starting RequestType, and rules run last, so the new object starts with its
            // broken-rule state already set.
            this.InitializeIdentityFields();
            InitializeLists();

            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Called by the DataPortal, gets the RequestBillingRuleEntity
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Same order as `Child_Create`, but the row is loaded before tracking. The fetched
            // RequestType therefore becomes the original value, and rules are checked against the
            // loaded data.
            this.InitializeIdentityFields();
            InitializeLists();

            Fetch(reader);
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the RequestBillingRuleEntity from the DataReader
        /// </summary>
        /// <param name="reader"></param>
        private void Fetch(CPSafeDataReader reader)
        {
            // Every column named here must be present in the reader, including the joined name
            // columns such as RequestTypeName and FixedFeeName. `RequestBillingType` is read as a
            // byte and widened to `Int16`.
            LoadProperty(EngRequestBillingRuleIdProperty, reader.GetGuid("EngRequestBillingRuleId"));
            LoadProperty(RequestTypeProperty, reader.GetCodeField("RequestType", "RequestTypeName", "RTAvailToGuest"));
            LoadProperty(RequestBillingTypeProperty, new IdentityField<Int16>(reader.GetByte("RequestBillingType"), reader.GetString("RequestBillingTypeName")));
            LoadProperty(BillingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRoleName"));
            LoadProperty(FixedFeeIdProperty, reader.GetNullableIdentityField("FixedFeeId", "FixedFeeName"));
            LoadProperty(AvailToGuestProperty, reader.GetBoolean("AvailToGuest"));
            LoadProperty(SLARequiredToGuestProperty, reader.GetBoolean("SLARequiredToGuest"));
            LoadProperty(TrackSLAProperty, reader.GetBoolean("TrackSLA"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(AvailToEnterpriseProperty, reader.GetBoolean("AvailToEnterprise"));
            LoadProperty(SLARequiredToEnterpriseProperty, reader.GetBoolean("SLARequiredToEnterprise"));
            LoadProperty(UpdatedBillingTypeProperty, reader.GetBoolean("UpdatedBillingType"));
            LoadProperty(EngForceFixedFeeSelectionProperty, reader.GetBoolean("EngForceFixedFeeSelection"));

        }

        /// <summary>
        /// Called by the DataPortal, inserts the RequestBillingRuleEntity
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // The logged-in user comes from the CSLA global context as a string and must parse as
            // a Guid, or the `Guid` constructor throws `FormatException` before any SQL runs. The
            // same user is stored as both creator and updater.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>((Guid?)new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("INSERT INTO  [EngRequestBillingRule] (");
            sb.Append("             EngRequestBillingRuleId ");
            sb.Append("            ,CustomerId ");
            sb.Append("            ,EngagementId ");
            sb.Append("            ,RequestType ");
            sb.Append("            ,RequestBillingType ");
            sb.Append("            ,BillingRoleId ");
            sb.Append("            ,FixedFeeId ");
            sb.Append("            ,AvailToGuest ");
            sb.Append("            ,SLARequiredToGuest ");
            sb.Append("            ,TrackSLA ");
            sb.Append("            ,CreatedOn ");
            sb.Append("            ,CreatedBy ");
            sb.Append("            ,UpdatedOn ");
            sb.Append("            ,UpdatedBy ");
            sb.Append("            ,Deleted ");
            sb.Append("            ,AvailToEnterprise ");
            sb.Append("            ,SLARequiredToEnterprise ");
            sb.Append("            ,UpdatedBillingType ");
            sb.Append(") VALUES (");
            sb.Append("             @EngRequestBillingRuleId ");
            sb.Append("            ,@CustomerId ");
            sb.Append("            ,@EngagementId ");
            sb.Append("            ,@RequestType ");
            sb.Append("            ,@RequestBillingType ");
            sb.Append("            ,@BillingRoleId ");
            sb.Append("            ,@FixedFeeId ");
            sb.Append("            ,@AvailToGuest ");
            sb.Append("            ,@SLARequiredToGuest ");
            sb.Append("            ,@TrackSLA ");
            // Both timestamp columns take the database server's current time, so created and
            // updated times match on a new row.
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@CreatedBy ");
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@UpdatedBy ");
            sb.Append("            ,@Deleted ");
            sb.Append("            ,@AvailToEnterprise ");
            sb.Append("            ,@SLARequiredToEnterprise ");
            sb.Append("            ,@UpdatedBillingType ");
            sb.Append(")");
            // The command is attached to the caller's connection and transaction, so the insert
            // commits or rolls back with the parent's save.
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@EngRequestBillingRuleId", DbType.Guid, (ReadProperty(EngRequestBillingRuleIdProperty)));
                // This object must sit two levels below an `EngagementEntity` (for example inside
                // a list owned by the engagement), or the cast throws. The customer and engagement
                // ids are written from that engagement, not from this object.
                db.AddInParameter(command, "@CustomerId", DbType.Guid, ((EngagementEntity)Parent.Parent).CustomerId.Id);
                db.AddInParameter(command, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
                // `DBValue` on the identity-field properties supplies the id to store. The Boolean
                // properties are passed directly.
                db.AddInParameter(command, "@RequestType", DbType.AnsiString, ReadProperty(RequestTypeProperty).DBValue);
                db.AddInParameter(command, "@RequestBillingType", DbType.Byte, ReadProperty(RequestBillingTypeProperty).DBValue);
                db.AddInParameter(command, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                db.AddInParameter(command, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
                db.AddInParameter(command, "@AvailToGuest", DbType.Boolean, (ReadProperty(AvailToGuestProperty)));
                db.AddInParameter(command, "@SLARequiredToGuest", DbType.Boolean, (ReadProperty(SLARequiredToGuestProperty)));
                db.AddInParameter(command, "@TrackSLA", DbType.Boolean, (ReadProperty(TrackSLAProperty)));
                db.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(command, "@Deleted", DbType.Boolean, (ReadProperty(DeletedProperty)));
                db.AddInParameter(command, "@AvailToEnterprise", DbType.Boolean, (ReadProperty(AvailToEnterpriseProperty)));
                db.AddInParameter(command, "@SLARequiredToEnterprise", DbType.Boolean, (ReadProperty(SLARequiredToEnterpriseProperty)));
                db.AddInParameter(command, "@UpdatedBillingType", DbType.Boolean, (ReadProperty(UpdatedBillingTypeProperty)));
                command.ExecuteNonQuery();
            }
            // Passes the same transaction on to any child objects registered in the field manager,
            // after this row has been written.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Called by the DataPortal, updates the RequestBillingRuleEntity
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            // Only the updater is re-stamped. CreatedOn and CreatedBy are not in the SET list, so
            // they keep their stored values.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>((Guid?)new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("UPDATE  [EngRequestBillingRule] ");
            sb.Append("SET     CustomerId = @CustomerId ");
            sb.Append("       ,EngagementId = @EngagementId ");
            sb.Append("       ,RequestType = @RequestType ");
            sb.Append("       ,RequestBillingType = @RequestBillingType ");
            sb.Append("       ,BillingRoleId = @BillingRoleId ");
            sb.Append("       ,FixedFeeId = @FixedFeeId ");
            sb.Append("       ,AvailToGuest = @AvailToGuest ");
            sb.Append("       ,SLARequiredToGuest = @SLARequiredToGuest ");
            sb.Append("       ,TrackSLA = @TrackSLA ");
            sb.Append("       ,UpdatedOn = GetDate() ");
            sb.Append("       ,UpdatedBy = @UpdatedBy ");
            sb.Append("       ,Deleted = @Deleted ");
            sb.Append("       ,AvailToEnterprise = @AvailToEnterprise ");
            sb.Append("       ,SLARequiredToEnterprise = @SLARequiredToEnterprise ");
            sb.Append("       ,UpdatedBillingType = @UpdatedBillingType ");
            // Matches the single row by primary key. If no row has this id, the statement affects
            // nothing and raises no error.
            sb.Append("WHERE   EngRequestBillingRuleId = @EngRequestBillingRuleId ");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@EngRequestBillingRuleId", DbType.Guid, (ReadProperty(EngRequestBillingRuleIdProperty)));
                db.AddInParameter(command, "@CustomerId", DbType.Guid, ((EngagementEntity)Parent.Parent).CustomerId.Id);
                db.AddInParameter(command, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
                db.AddInParameter(command, "@RequestType", DbType.AnsiString, ReadProperty(RequestTypeProperty).DBValue);
                db.AddInParameter(command, "@RequestBillingType", DbType.Byte, ReadProperty(RequestBillingTypeProperty).DBValue);
                db.AddInParameter(command, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                db.AddInParameter(command, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
                db.AddInParameter(command, "@AvailToGuest", DbType.Boolean, (ReadProperty(AvailToGuestProperty)));
                db.AddInParameter(command, "@SLARequiredToGuest", DbType.Boolean, (ReadProperty(SLARequiredToGuestProperty)));
                db.AddInParameter(command, "@TrackSLA", DbType.Boolean, (ReadProperty(TrackSLAProperty)));
                db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(command, "@Deleted", DbType.Boolean, (ReadProperty(DeletedProperty)));
                db.AddInParameter(command, "@AvailToEnterprise", DbType.Boolean, (ReadProperty(AvailToEnterpriseProperty)));
                db.AddInParameter(command, "@SLARequiredToEnterprise", DbType.Boolean, (ReadProperty(SLARequiredToEnterpriseProperty)));
                db.AddInParameter(command, "@UpdatedBillingType", DbType.Boolean, (ReadProperty(UpdatedBillingTypeProperty)));

                command.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
        }
         
        /// <summary>
        /// Called by the DataPortal, deletes the RequestBillingRuleEntity
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // Soft delete: the row is kept and flagged, and the updater is stamped with the
            // logged-in user first so that the SQL below can record who deleted it.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>((Guid?)new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            // `@ResourceId` receives the freshly loaded UpdatedBy value. The in-memory `Deleted`
            // and `UpdatedOn` values are not read, because the SQL sets those columns itself.
            sb.Append("UPDATE EngRequestBillingRule SET Deleted=1, UpdatedOn=GetDate(), UpdatedBy=@ResourceId  ");
            sb.Append("WHERE EngRequestBillingRuleId = @BillingRuleId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                db.AddInParameter(command, "@BillingRuleId", DbType.Guid, (ReadProperty(EngRequestBillingRuleIdProperty)));
                db.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                command.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
        }
        #endregion
        /// <summary>
        /// Starting values keyed by property name, filled by `SetupPropertyTracking`. It is null
        /// until that method runs.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Loads the Original Values into the OriginalValues Dictionary
        /// </summary>
        public void SetupPropertyTracking()
        {
            // A new dictionary is built on each call, so any earlier snapshot is discarded. A null
            // RequestType is recorded as an identity field holding an empty string, so the entry
            // is never null.
            OriginalValues = new MobileDictionary<string, IDataField>();
            DataField<IdentityField<string>> RequestType = ReadProperty(RequestTypeProperty) == null ? new DataField<IdentityField<string>>(new IdentityField<string>(string.Empty)) : new DataField<IdentityField<string>>(ReadProperty(RequestTypeProperty));
            OriginalValues.Add("RequestType", RequestType);
        }

    }
    #endregion
}
