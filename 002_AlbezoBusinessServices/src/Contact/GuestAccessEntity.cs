/*
 * Maps one row of dbo.GuestAccess, keyed by CustomerId and ContactId, onto a CSLA child business
 * object. New objects come from NewGuestAccess through Child_Create, and existing ones from a data
 * reader through GetItem and Child_Fetch. When a parent saves, Child_Insert, Child_Update and
 * Child_DeleteSelf run inside the parent's transaction. RemoveGuestAccess deletes a row outside
 * any parent through DataPortal_Delete on its own connection. Insert, enable and delete consult
 * the CPLicenses counter for GUEST_LICENSE and may queue an email through
 * GuestAccessEmailQueueEntity. Inserts also add a customer-history record, and UpdateChildren
 * saves it in the same transaction.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.BusinessServices.Customer;
namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// Child object: the constructor calls MarkAsChild, so it is saved only through a parent's data
    /// portal call. OriginalValues and SetupPropertyTracking are the tracking members in this
    /// class.
    /// </summary>
    [Serializable]
    public class GuestAccessEntity : CPBusinessBase<GuestAccessEntity>, IChangeTracking, IPropertyTracking
    {
        /// <summary>
        /// The context the data portal carries with the object (LoggedInUser, ServerSettingsInfo, ...).
        /// </summary>
        private ContextDictionary MobileContext => ApplicationContext.GlobalContext;

        /// <summary>
        /// License code passed to every CPLicenses call here: MaxUsage on insert and enable, and
        /// ModifyUsage on insert and delete.
        /// </summary>
        const string GUEST_LICENSE = "GUL";


        #region Properties Definiiton
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(p => p.CustomerId);
        public System.Guid CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> ContactIdProperty = RegisterProperty<System.Guid>(p => p.ContactId);
        public System.Guid ContactId
        {
            get { return GetProperty(ContactIdProperty); }
            set { SetProperty(ContactIdProperty, value); }
        }

        /// <summary>
        /// Holds the sponsor's id, plus the sponsor names when loaded from a reader. Writes bind
        /// DBValue, while emails and criteria use Id.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> SponsorIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.SponsorId);
        public IdentityField<System.Guid> SponsorId
        {
            get { return GetProperty(SponsorIdProperty); }
            set { SetProperty(SponsorIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnabledProperty = RegisterProperty<bool>(p => p.Enabled);
        public bool Enabled
        {
            get { return GetProperty(EnabledProperty); }
            set { SetProperty(EnabledProperty, value); }
        }

        /// <summary>
        /// Child_Update treats Enabled true with PreEnabled false as a switch to enabled that needs
        /// a license check. Fetch does not load this value, so it stays false unless a caller sets
        /// it.
        /// </summary>
        public static readonly PropertyInfo<bool> PreenabledProperty = RegisterProperty<bool>(p => p.PreEnabled);
        public bool PreEnabled
        {
            get { return GetProperty(PreenabledProperty); }
            set { SetProperty(PreenabledProperty, value); }
        }

        /// <summary>
        /// Limited to 3 characters by the rule in AddRules. The license checks set it to "E" when
        /// they disable the guest.
        /// </summary>
        public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(p => p.Status);
        public string Status
        {
            get { return GetProperty(StatusProperty); }
            set { SetProperty(StatusProperty, value); }
        }

        /// <summary>
        /// Insert ignores this value and stores the server's GetDate(). Update writes the property
        /// value back.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ActivationDateProperty = RegisterProperty<SmartDate>(p => p.ActivationDate);
        public SmartDate ActivationDate
        {
            get { return GetProperty(ActivationDateProperty); }
            set { SetProperty(ActivationDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ExpiryDateProperty = RegisterProperty<SmartDate>(p => p.ExpiryDate);
        public SmartDate ExpiryDate
        {
            get { return GetProperty(ExpiryDateProperty); }
            set { SetProperty(ExpiryDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> LastAccessProperty = RegisterProperty<SmartDate>(p => p.LastAccess);
        public SmartDate LastAccess
        {
            get { return GetProperty(LastAccessProperty); }
            set { SetProperty(LastAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnableCollaborationProperty = RegisterProperty<bool>(p => p.EnableCollaboration);
        public bool EnableCollaboration
        {
            get { return GetProperty(EnableCollaborationProperty); }
            set { SetProperty(EnableCollaborationProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnableProjectReviewProperty = RegisterProperty<bool>(p => p.EnableProjectReview);
        public bool EnableProjectReview
        {
            get { return GetProperty(EnableProjectReviewProperty); }
            set { SetProperty(EnableProjectReviewProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnableInvoiceReviewProperty = RegisterProperty<bool>(p => p.EnableInvoiceReview);
        public bool EnableInvoiceReview
        {
            get { return GetProperty(EnableInvoiceReviewProperty); }
            set { SetProperty(EnableInvoiceReviewProperty, value); }
        }


        public static readonly PropertyInfo<bool> EnableOnlineSupportProperty = RegisterProperty<bool>(p => p.EnableOnlineSupport);
        public bool EnableOnlineSupport
        {
            get { return GetProperty(EnableOnlineSupportProperty); }
            set { SetProperty(EnableOnlineSupportProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnableDirectoryAccessProperty = RegisterProperty<bool>(p => p.EnableDirectoryAccess);
        public bool EnableDirectoryAccess
        {
            get { return GetProperty(EnableDirectoryAccessProperty); }
            set { SetProperty(EnableDirectoryAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnableAllUsersProperty = RegisterProperty<bool>(p => p.EnableAllUsers);
        public bool EnableAllUsers
        {
            get { return GetProperty(EnableAllUsersProperty); }
            set { SetProperty(EnableAllUsersProperty, value); }
        }

        public static readonly PropertyInfo<bool> EnableWorkflowAccessProperty = RegisterProperty<bool>(p => p.EnableWorkflowAccess);
        public bool EnableWorkflowAccess
        {
            get { return GetProperty(EnableWorkflowAccessProperty); }
            set { SetProperty(EnableWorkflowAccessProperty, value); }
        }

        public static readonly PropertyInfo<bool> WFCloseAnyTimeProperty = RegisterProperty<bool>(p => p.WFCloseAnyTime);
        public bool WFCloseAnyTime
        {
            get { return GetProperty(WFCloseAnyTimeProperty); }
            set { SetProperty(WFCloseAnyTimeProperty, value); }
        }

        /// <summary>
        /// Read-only. Fetch loads it, but neither insert nor update writes it.
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
        }
        #endregion

        /// <summary>
        /// Backs a lazily loaded child list. Nothing loads it until Histories is first read.
        /// </summary>
        public static readonly PropertyInfo<CustomerHistoryEntityList> CustomerHistoriesProperty = RegisterProperty<CustomerHistoryEntityList>(p => p.Histories);
        /// <summary>
        /// Gets the Customer Histories
        /// </summary>
        public CustomerHistoryEntityList Histories
        {
            get
            {
                // The first read fetches the customer's existing histories with CustomerId and 0
                // and raises PropertyChanged. Later reads return the cached list, so CustomerId
                // must already be loaded when this runs.
                if (!FieldManager.FieldExists(CustomerHistoriesProperty))
                {
                    LoadProperty(CustomerHistoriesProperty, CustomerHistoryEntityList.GetHistories(ReadProperty(CustomerIdProperty),0));
                    OnPropertyChanged(CustomerHistoriesProperty);
                }
                return GetProperty(CustomerHistoriesProperty);
            }
        }

        /// <summary>
        /// Set to true by the license checks in UpdateLicenceForInsert and Child_Update. Nothing in
        /// this class sets it back to false. It is internal, so callers in the assembly can inspect
        /// it after a save.
        /// </summary>
        public static readonly PropertyInfo<bool> InsufficientLicenseProperty = RegisterProperty<bool>(p => p.InsufficientLicense);
        /// <summary>
        /// Flag that indicates that there was not enough guest licenses.
        /// </summary>
        internal bool InsufficientLicense
        {
            get { return GetProperty(InsufficientLicenseProperty); }
        }



        /// <summary>
        /// Runs through DataPortal.CreateChild from NewGuestAccess. Keys are loaded after the base
        /// initialization and before the rules check, so rules see the real ids.
        /// </summary>
        protected void Child_Create(CriteriaGuestAccess criteria)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();


            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(ContactIdProperty, criteria.ContactId);
            // Only the sponsor id is known here, so the IdentityField carries no sponsor names.
            LoadProperty(SponsorIdProperty, new IdentityField<Guid>(criteria.SponsorId));

            
            SetupPropertyTracking();
            
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// The reader must already be positioned on a row. FetchChild calls Child_Fetch with it.
        /// </summary>
        internal static GuestAccessEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<GuestAccessEntity>(reader);
        }


        /// <summary>
        /// Same order as Child_Create: initialize, load, reset tracking, then check rules.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();
            InitializeLists();



            Fetch(reader);

            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Column names must match the query that produced the reader. A missing column fails at
        /// the matching Get call.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {

            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(ContactIdProperty, reader.GetGuid("ContactId"));
            // Builds the IdentityField from three columns: the id and two name columns.
            LoadProperty(SponsorIdProperty, reader.GetIdentityField("SponsorId", "SponsorName", "SponsorAlternateName"));
            LoadProperty(EnabledProperty, reader.GetBoolean("Enabled"));
            LoadProperty(StatusProperty, reader.GetString("Status"));
            LoadProperty(ActivationDateProperty, reader.GetDateTime("ActivationDate"));
            LoadProperty(ExpiryDateProperty, reader.GetSmartDate("ExpiryDate"));
            LoadProperty(LastAccessProperty, reader.GetSmartDate("LastAccess"));
            LoadProperty(EnableCollaborationProperty, reader.GetBoolean("EnableCollaboration"));
            LoadProperty(EnableProjectReviewProperty, reader.GetBoolean("EnableProjectReview"));
            LoadProperty(EnableInvoiceReviewProperty, reader.GetBoolean("EnableInvoiceReview"));
            LoadProperty(EnableOnlineSupportProperty, reader.GetBoolean("EnableOnlineSupport"));
            LoadProperty(EnableDirectoryAccessProperty, reader.GetBoolean("EnableDirectoryAccess"));
            LoadProperty(EnableAllUsersProperty, reader.GetBoolean("EnableAllUsers"));
            LoadProperty(EnableWorkflowAccessProperty, reader.GetBoolean("EnableWorkflowAccess"));
            LoadProperty(WFCloseAnyTimeProperty, reader.GetBoolean("WFCloseAnyTime"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
        }


        /// <summary>
        /// Called by the parent's save with its open transaction. The license check runs first
        /// because it can change Enabled and Status before they are bound. Afterwards the history
        /// record is added and children are saved in the same transaction.
        /// </summary>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            // Must stay before the parameters are read. Otherwise a disabled state set by the
            // license check would not reach the inserted row.
            UpdateLicenceForInsert();
            var database = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder(1024);

            cmdText.Append("INSERT INTO   dbo.GuestAccess (");
            cmdText.Append("             CustomerId ");
            cmdText.Append("            ,ContactId ");
            cmdText.Append("            ,SponsorId ");
            cmdText.Append("            ,Enabled ");
            cmdText.Append("            ,Status ");
            cmdText.Append("            ,ActivationDate ");
            cmdText.Append("            ,ExpiryDate ");
            cmdText.Append("            ,LastAccess ");
            cmdText.Append("            ,EnableCollaboration ");
            cmdText.Append("            ,EnableProjectReview ");
            cmdText.Append("            ,EnableInvoiceReview ");
            cmdText.Append("            ,EnableOnlineSupport ");
            cmdText.Append("            ,EnableDirectoryAccess ");
            cmdText.Append("            ,EnableAllUsers ");
            cmdText.Append("            ,EnableWorkflowAccess ");
            cmdText.Append("            ,WFCloseAnyTime ");
            cmdText.Append("            ,CreatedOn ");
            cmdText.Append("            ,CreatedBy ");
            cmdText.Append("            ,UpdatedOn ");
            cmdText.Append("            ,UpdatedBy ");
            cmdText.Append(") VALUES (");
            cmdText.Append("             @CustomerId ");
            cmdText.Append("            ,@ContactId ");
            cmdText.Append("            ,@SponsorId ");
            cmdText.Append("            ,@Enabled ");
            cmdText.Append("            ,@Status ");
            // ActivationDate and CreatedOn both come from the database clock, not from the object.
            cmdText.Append("            ,GetDate() ");
            cmdText.Append("            ,@ExpiryDate ");
            cmdText.Append("            ,@LastAccess ");
            cmdText.Append("            ,@EnableCollaboration ");
            cmdText.Append("            ,@EnableProjectReview ");
            cmdText.Append("            ,@EnableInvoiceReview ");
            cmdText.Append("            ,@EnableOnlineSupport ");
            cmdText.Append("            ,@EnableDirectoryAccess ");
            cmdText.Append("            ,@EnableAllUsers ");
            cmdText.Append("            ,@EnableWorkflowAccess ");
            cmdText.Append("            ,@WFCloseAnyTime ");
            cmdText.Append("            ,GetDate() ");
            cmdText.Append("            ,@CreatedBy ");
            // New rows store NULL for UpdatedOn and UpdatedBy. Only Child_Update fills them.
            cmdText.Append("            ,NULL ");
            cmdText.Append("            ,NULL ");
            cmdText.Append(")");
            using (var cmd = CPUtilities.GetSqlStringCommand(database, cmdText.ToString()))
            {
                // Enlists the command in the parent's connection and transaction, so a later
                // failure rolls the row back with the rest of the save.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                database.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                database.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, ReadProperty(ContactIdProperty));
                database.AddInParameter(cmd, "@SponsorId", System.Data.DbType.Guid, ReadProperty(SponsorIdProperty).DBValue);
                database.AddInParameter(cmd, "@Enabled", System.Data.DbType.Boolean, ReadProperty(EnabledProperty));
                database.AddInParameter(cmd, "@Status", System.Data.DbType.AnsiString, ReadProperty(StatusProperty));
                // SmartDate.DBValue gives DBNull for an empty date, so unset ExpiryDate and
                // LastAccess become NULL columns.
                database.AddInParameter(cmd, "@ExpiryDate", System.Data.DbType.DateTime, ReadProperty(ExpiryDateProperty).DBValue);
                database.AddInParameter(cmd, "@LastAccess", System.Data.DbType.DateTime, ReadProperty(LastAccessProperty).DBValue);
                database.AddInParameter(cmd, "@EnableCollaboration", System.Data.DbType.Boolean, ReadProperty(EnableCollaborationProperty));
                database.AddInParameter(cmd, "@EnableProjectReview", System.Data.DbType.Boolean, ReadProperty(EnableProjectReviewProperty));
                database.AddInParameter(cmd, "@EnableInvoiceReview", System.Data.DbType.Boolean, ReadProperty(EnableInvoiceReviewProperty));
                database.AddInParameter(cmd, "@EnableOnlineSupport", System.Data.DbType.Boolean, ReadProperty(EnableOnlineSupportProperty));
                database.AddInParameter(cmd, "@EnableDirectoryAccess", System.Data.DbType.Boolean, ReadProperty(EnableDirectoryAccessProperty));
                database.AddInParameter(cmd, "@EnableAllUsers", System.Data.DbType.Boolean, ReadProperty(EnableAllUsersProperty));
                database.AddInParameter(cmd, "@EnableWorkflowAccess", System.Data.DbType.Boolean, ReadProperty(EnableWorkflowAccessProperty));
                database.AddInParameter(cmd, "@WFCloseAnyTime", System.Data.DbType.Boolean, ReadProperty(WFCloseAnyTimeProperty));
                // The creator id comes from the "LoggedInUser" entry in the global context. The
                // call throws if that entry is missing or is not a Guid string.
                database.AddInParameter(cmd, "@CreatedBy", System.Data.DbType.Guid, new Guid(this.MobileContext["LoggedInUser"].ToString()));
                cmd.ExecuteNonQuery();
            }

            // The history is added only after the INSERT succeeds. UpdateChildren then saves the
            // Histories list through the same transaction.
            CreateTraceHistoryRecordForInsert();
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Only touches the object when MaxUsage returns non-zero. Trace: MaxUsage 0,
        /// ModifyUsage(…, 1, true) 0, RequireApproval false gives an email with NewEmailId, or
        /// Guid.Empty when none is set. With MaxUsage 0 and ModifyUsage non-zero, nothing changes
        /// and the insert goes ahead as given. A non-zero MaxUsage disables the guest instead.
        /// </summary>
        private void UpdateLicenceForInsert()
        {
            var lic = new Albezo.CommonServices.CPLicenses();
            GuestAccessSettings guestSettings = GuestAccessSettings.GetGuestAccessSettings();
            if (lic.MaxUsage(GUEST_LICENSE) == 0)
            {
                // Check to see if we can increment the license ammount
                if (lic.ModifyUsage(GUEST_LICENSE, 1, true) == 0)
                {
                    if (!guestSettings.RequireApproval)
                    {
                        // "C" and "R" are passed through to SendSpecificMail unchanged. The queued
                        // email id it returns is discarded.
                        Albezo.BusinessServices.Email.GuestAccessEmailQueueEntity.SendSpecificMail(ReadProperty<System.Guid>(ContactIdProperty), ReadProperty<IdentityField<System.Guid>>(SponsorIdProperty).Id, "C", "R", !guestSettings.NewEmailId.HasValue ? System.Guid.Empty : guestSettings.NewEmailId.Value);
                    }
                }
            }
            else
            {
                // LoadProperty bypasses rules and change notification. These values still reach
                // the row because the INSERT reads them afterwards.
                LoadProperty(EnabledProperty, false);
                LoadProperty(StatusProperty, "E");
                LoadProperty(InsufficientLicenseProperty, true);
            }
        }

        /// <summary>
        /// Runs on a parent save of a dirty, non-new child. Only a switch from PreEnabled false to
        /// Enabled true is license-checked. Unlike insert, this path reads MaxUsage only and does
        /// not call ModifyUsage.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
           
            if ((ReadProperty(EnabledProperty) == true) && (ReadProperty(PreenabledProperty) == false))
            {
                Albezo.CommonServices.CPLicenses lic  = new Albezo.CommonServices.CPLicenses();
                // Same outcome as the insert path when MaxUsage is non-zero: Enabled false, Status
                // "E", InsufficientLicense true. These values are then written by the UPDATE
                // below.
                if (lic.MaxUsage(GUEST_LICENSE) != 0)
                {
                    LoadProperty(EnabledProperty, false);
                    LoadProperty(StatusProperty, "E");
                    LoadProperty(InsufficientLicenseProperty, true);
                }
            }
            var database = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder(512);
            cmdText.Append("UPDATE   dbo.GuestAccess ");
            // CustomerId and ContactId are absent from SET because they form the WHERE key and
            // cannot be changed through an update.
            cmdText.Append("SET     SponsorId = @SponsorId ");
            cmdText.Append("       ,Enabled = @Enabled ");
            cmdText.Append("       ,Status = @Status ");
            cmdText.Append("       ,ActivationDate = @ActivationDate ");
            cmdText.Append("       ,ExpiryDate = @ExpiryDate ");
            cmdText.Append("       ,LastAccess = @LastAccess ");
            cmdText.Append("       ,EnableCollaboration = @EnableCollaboration ");
            cmdText.Append("       ,EnableProjectReview = @EnableProjectReview ");
            cmdText.Append("       ,EnableInvoiceReview = @EnableInvoiceReview ");
            cmdText.Append("       ,EnableOnlineSupport = @EnableOnlineSupport ");
            cmdText.Append("       ,EnableDirectoryAccess = @EnableDirectoryAccess ");
            cmdText.Append("       ,EnableAllUsers = @EnableAllUsers ");
            cmdText.Append("       ,EnableWorkflowAccess = @EnableWorkflowAccess ");
            cmdText.Append("       ,WFCloseAnyTime = @WFCloseAnyTime ");
            cmdText.Append("       ,UpdatedOn = GetDate() ");
            cmdText.Append("       ,UpdatedBy = @UpdatedBy ");
            cmdText.Append("WHERE   CustomerId = @CustomerId ");
            cmdText.Append("AND     ContactId = @ContactId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(database, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                database.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                database.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, ReadProperty(ContactIdProperty));
                database.AddInParameter(cmd, "@SponsorId", System.Data.DbType.Guid, ReadProperty(SponsorIdProperty).DBValue);
                database.AddInParameter(cmd, "@Enabled", System.Data.DbType.Boolean, ReadProperty(EnabledProperty));
                database.AddInParameter(cmd, "@Status", System.Data.DbType.AnsiString, ReadProperty(StatusProperty));
                // ActivationDate is written here from the property, unlike insert, which uses
                // GetDate().
                database.AddInParameter(cmd, "@ActivationDate", System.Data.DbType.DateTime, ReadProperty(ActivationDateProperty).DBValue);
                database.AddInParameter(cmd, "@ExpiryDate", System.Data.DbType.DateTime, ReadProperty(ExpiryDateProperty).DBValue);
                database.AddInParameter(cmd, "@LastAccess", System.Data.DbType.DateTime, ReadProperty(LastAccessProperty).DBValue);
                database.AddInParameter(cmd, "@EnableCollaboration", System.Data.DbType.Boolean, ReadProperty(EnableCollaborationProperty));
                database.AddInParameter(cmd, "@EnableProjectReview", System.Data.DbType.Boolean, ReadProperty(EnableProjectReviewProperty));
                database.AddInParameter(cmd, "@EnableInvoiceReview", System.Data.DbType.Boolean, ReadProperty(EnableInvoiceReviewProperty));
                database.AddInParameter(cmd, "@EnableOnlineSupport", System.Data.DbType.Boolean, ReadProperty(EnableOnlineSupportProperty));
                database.AddInParameter(cmd, "@EnableDirectoryAccess", System.Data.DbType.Boolean, ReadProperty(EnableDirectoryAccessProperty));
                database.AddInParameter(cmd, "@EnableAllUsers", System.Data.DbType.Boolean, ReadProperty(EnableAllUsersProperty));
                database.AddInParameter(cmd, "@EnableWorkflowAccess", System.Data.DbType.Boolean, ReadProperty(EnableWorkflowAccessProperty));
                database.AddInParameter(cmd, "@WFCloseAnyTime", System.Data.DbType.Boolean, ReadProperty(WFCloseAnyTimeProperty));
                // Same context lookup as insert. The save fails if "LoggedInUser" is missing or is
                // not a Guid.
                database.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, new Guid(this.MobileContext["LoggedInUser"].ToString()));
                cmd.ExecuteNonQuery();
            }

            
            // CreateTraceHistoryRecordForUpdate has an empty body, so updates add no history.
            // UpdateChildren still saves any loaded children.
            CreateTraceHistoryRecordForUpdate();
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Parent-driven delete inside the parent's transaction. After the row is removed, the
        /// license counter is adjusted through the same helper as DataPortal_Delete.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            var database = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder(128);
            cmdText.Append("DELETE   dbo.GuestAccess ");
            cmdText.Append("WHERE   CustomerId = @CustomerId ");
            cmdText.Append("AND     ContactId = @ContactId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(database, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                database.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                database.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, ReadProperty(ContactIdProperty));
                cmd.ExecuteNonQuery();
            }



            // Builds criteria from the current properties so UpdateLicenceForDelete gets the same
            // shape of input as the root delete path.
            var criteria = new CriteriaGuestAccess(ReadProperty(CustomerIdProperty), ReadProperty(ContactIdProperty), ReadProperty(SponsorIdProperty).Id);
            UpdateLicenceForDelete(criteria);
        }


        
        /// <summary>
        /// Reached through RemoveGuestAccess. It opens its own connection with no transaction, so
        /// the DELETE commits on its own before the license update runs.
        /// </summary>
        protected void DataPortal_Delete(CriteriaGuestAccess criteria)
        {
            var database = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder(128);
            cmdText.Append("DELETE   dbo.GuestAccess ");
            cmdText.Append("WHERE   CustomerId = @CustomerId ");
            cmdText.Append("AND     ContactId = @ContactId ");
            using (var cn = (SqlConnection)database.CreateConnection())
            {
                cn.Open();
                using (var cmd = CPUtilities.GetSqlStringCommand(database, cmdText.ToString()))
                {
                    cmd.Connection = cn;
                    database.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, criteria.CustomerId);
                    database.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, criteria.ContactId);
                    cmd.ExecuteNonQuery();
                }
                cn.Close();
            }

            // Runs after the connection is disposed, whether or not any row matched the key.
            UpdateLicenceForDelete(criteria);
        }


        /// <summary>
        /// Logic to Update the Licence from the guest access when deleted
        /// </summary>
        /// <param name="criteria"></param>
        private void UpdateLicenceForDelete(CriteriaGuestAccess criteria)
        {
            // GuestAccessSettings is loaded before the counter change, even though it is only used
            // when an email is sent.
            var lic = new Albezo.CommonServices.CPLicenses();
            GuestAccessSettings guestSettings = GuestAccessSettings.GetGuestAccessSettings();
            // Passes false as the direction. The deletion email goes out only when ModifyUsage
            // returns 0, using DeletedEmailId, or Guid.Empty when none is set.
            if (lic.ModifyUsage(GUEST_LICENSE, 1, false) == 0)
            {
                Albezo.BusinessServices.Email.GuestAccessEmailQueueEntity.SendSpecificMail(criteria.ContactId, criteria.SponsorId, "C", "R", !guestSettings.DeletedEmailId.HasValue ? System.Guid.Empty : guestSettings.DeletedEmailId.Value);
            }
        }

        #region"Send Email"

        /// <summary>
        /// Reminder email
        /// </summary>

        public static System.Guid SendEmailReminder(System.Guid contactId, System.Guid sponsorId, System.Guid reminderEmailId)
        {
            // Forwards straight to SendSpecificMail and returns the id of the queued email.
            // SendReminder makes the same call.
            return Albezo.BusinessServices.Email.GuestAccessEmailQueueEntity.SendSpecificMail(contactId, sponsorId, "C", "R", reminderEmailId);
        }
        #endregion

        #region "Manul Send"
        /// <summary>
        /// Reminder email
        /// </summary>

        public static System.Guid SendReminder(System.Guid contactId, System.Guid sponsorId, System.Guid reminderEmailId)
        {
            // Same arguments and result as SendEmailReminder.
            return Albezo.BusinessServices.Email.GuestAccessEmailQueueEntity.SendSpecificMail(contactId, sponsorId, "C", "R", reminderEmailId);
        }
        #endregion


        #region"Reset Password"
        /// <summary>
        /// Reset Password
        /// </summary>
        public static System.Guid ResetPassword(System.Guid contactId, System.Guid sponsorId, System.Guid reminderEmailId)
        {
            // The password is stored before the email is queued, so the email follows the saved
            // change. If the update throws, no email is sent.
            Guid id = Guid.Empty;
            // A fresh password from ContactEntity.CreatePassword is passed in plain text.
            // UpdateWebPassword encrypts it before writing.
            UpdateWebPassword(ContactEntity.CreatePassword(), contactId, sponsorId);
            id = Albezo.BusinessServices.Email.GuestAccessEmailQueueEntity.SendSpecificMail(contactId, sponsorId, "C", "R", reminderEmailId);
            return id;
        }

        /// <summary>
        /// Encrypts with a key built from the contact id. The Guid's default text form is
        /// upper-cased and passed through AppendBracesToId, so the key depends only on the contact.
        /// The sponsor id is stored as UpdatedBy.
        /// </summary>
        private static void UpdateWebPassword(string password, System.Guid contactId, System.Guid sponsorId)
        {
            Albezo.CommonServices.Crypto mechCrypto = new Albezo.CommonServices.Crypto();
            mechCrypto.GenerateKey(Albezo.CommonServices.Utility.AppendBracesToId(contactId.ToString().ToUpper()));
            password = mechCrypto.Encrypt( password);
            var db = CPUtilities.CreateDatabase();
            var cmdText = "UPDATE Contact SET WebPassword = @Password , UpdatedBy = @SponsorId, UpdatedOn = GetDate() WHERE ContactId = @ContactId";
            using (var cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                // ExecuteScalar runs the UPDATE, and its return value is ignored.
                using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
                {
                    cmd.Connection = cn;
                    db.AddInParameter(cmd, "@Password", System.Data.DbType.String, password);
                    db.AddInParameter(cmd, "@SponsorId", System.Data.DbType.Guid, sponsorId);
                    db.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, contactId);
                    cmd.ExecuteScalar();
                }
                cn.Close();
            }
        }

        #endregion

        #region "Factory Methods"

        /// <summary>
        /// Factory Method to Create a New Guest Access 
        /// </summary>
        /// <returns>GuestAccessEntity</returns>
        public static GuestAccessEntity NewGuestAccess(System.Guid custId, System.Guid contactId, System.Guid sponsorId)
        {
            // CreateChild invokes Child_Create with these ids. The object is not saved until its
            // parent saves.
            return DataPortal.CreateChild<GuestAccessEntity>(new CriteriaGuestAccess(custId, contactId, sponsorId));
        }


        #endregion

        #region "Factory Methods"
        /// <summary>
        /// Factory Method to Remove an Existing Guest Access
        /// </summary>
        public static void RemoveGuestAccess(System.Guid custId, System.Guid contactId, System.Guid sponsorId)
        {
            // A root-level delete: the data portal routes this to DataPortal_Delete, with no
            // parent or transaction involved.
            DataPortal.Delete<GuestAccessEntity>(new CriteriaGuestAccess(custId, contactId, sponsorId));
        }
        #endregion




        #region Constructor
        public GuestAccessEntity()
        {
            // MarkAsChild stops the object from being saved directly. DisableIEditableObject turns
            // off the IEditableObject begin/cancel/end edit behaviour.
            MarkAsChild();
            DisableIEditableObject = true;
        }
        #endregion

        #region Business Rule
        /// <summary>
        /// CSLA runs this once per type, so the loader command result is shared by all instances.
        /// Page content and metadata for the two listed codes drive AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            var pageContentCodes = new Csla.Core.MobileList<string>();

            pageContentCodes.Add("99999");
            pageContentCodes.Add("99998");



            var result = BusinessRulesLoaderCommand.Execute(pageContentCodes, string.Empty);

            AddRules(result.PageContent, result.MetaData);

        }
        /// <summary>
        /// Metadata rules are added first. The Status length rule, capped at 3 with key "x-Status",
        /// is added only when page content was returned, so a null page-content result leaves
        /// Status unchecked.
        /// </summary>
        private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            ////Add all the rules that has been defined from the meta data
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);

            if (pc != null)
            {
                BusinessRules.AddRule(new StringMaxLengthRule(StatusProperty, "x-Status", 3));
            }
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Initializes identity fields through the base class before any LoadProperty of SponsorId.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }
        /// <summary>
        /// Empty hook called by create and fetch. This class has no lists that need setup.
        /// </summary>
        protected void InitializeLists()
        {
            
        }
        



        #endregion


        #region Tracing
        /// <summary>
        /// Reset to an empty dictionary by SetupPropertyTracking after create and fetch. Nothing in
        /// this class adds entries.
        /// </summary>
        public Csla.Core.MobileDictionary<string, Albezo.CommonServices.Shared.IDataField> OriginalValues { get; set; }
        /// <summary>
        /// Call to capture the first set of values of a newly retrieved record. This mechanism is used to keep track of which values have changed.
        /// </summary>
        public void SetupPropertyTracking()
        {
            OriginalValues = new Csla.Core.MobileDictionary<string, Albezo.CommonServices.Shared.IDataField>();
        }

        /// <summary>
        /// Reads the CustomerHistoryTracking flag from the "ServerSettingsInfo" context entry. A
        /// missing or different-typed entry throws. With tracking on, the history row is typed
        /// "Contact", filtered 1, and references this contact.
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
            bool blnCreateTracingRecord = ((Albezo.CommonServices.Shared.ServerSettingsInfo)(this.MobileContext["ServerSettingsInfo"])).CustomerHistoryTracking;

            if (blnCreateTracingRecord == true)
            {
                // Touching Histories here triggers its lazy load of the customer's existing
                // histories before the new item is added.
                CustomerHistoryEntity history = Histories.NewHistoryItem(CustomerId);
                history.CustomerHistoryType = "Contact";
                history.Filter = 1;
                history.ReferenceId = this.ContactId;
                history.Trace = GenerateTraceForInsert();
                history.Comments = string.Empty;
                Histories.Add(history);
            }

        }

        /// <summary>
        /// Builds a pipe-delimited trace. The first part is the label for "94664" + "|2||" + the
        /// logged-in user's resource name. When any feature flag is set, it appends "|1||" + label
        /// "94665" + "|2||" and a comma list of the enabled features.
        /// </summary>
        public string GenerateTraceForInsert()
        {
            StringBuilder mechTrace = new StringBuilder(512);

            string resourceText;
            // One batch lookup for every page-content code used below. GetPageContentValue calls
            // then read from this list.
            Albezo.CommonServices.BO.Globalization.PageContentNameValueList pageStrings = Albezo.CommonServices.BO.Globalization.PageContentNameValueList.GetStrings(new string[] { "64041", "64042", "64043", "64044", "64045", "94664", "94665", "94666", "97194" });
            string resourcePluralName = Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetCaptionDescription("PluralTitle", "Resource").Description;
            // Three list entries need a caption inserted into their text, so they are formatted up
            // front and chosen by code in the switch below.
            string allUserTextValue = pageStrings.GetPageContentValue("64044", new String[] { resourcePluralName });
            string guestText = pageStrings.GetPageContentValue("64043", new String[] { Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description }); ;

            string invoicePluralName = Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description;
            string invoiceSingularName = pageStrings.GetPageContentValue("97194", new String[] { invoicePluralName });

            // Another context lookup of "LoggedInUser". Its active resource's name appears in the
            // trace.
            resourceText = Albezo.BusinessServices.Resource.ResourceInfo.GetActiveResource(new System.Guid(this.MobileContext["LoggedInUser"].ToString())).Name;

            mechTrace.AppendFormat("{0}|2||{1}", pageStrings.GetPageContentValue("94664"), resourceText);

            string allValues = string.Empty;
            string step1 = "";
            string step2 = "";
            string step3 = "";
            string step4 = "";
            string step5 = "";
            string step6 = "";


            // Each enabled flag stores its page-content code in a slot. Empty slots are skipped,
            // and the codes double as switch keys.
            if (ReadProperty<bool>(EnableCollaborationProperty) == true) step3 = "64041";
            if (ReadProperty<bool>(EnableProjectReviewProperty) == true) step4 = "64042";
            if (ReadProperty<bool>(EnableInvoiceReviewProperty) == true) step2 = "97194";
            if (ReadProperty<bool>(EnableDirectoryAccessProperty) == true) { step5 = "64043"; }
            if (ReadProperty<bool>(EnableAllUsersProperty) == true) step1 = "64044";
            if (ReadProperty<bool>(EnableOnlineSupportProperty) == true) step6 = "64045";


            // Fixes the list order: collaboration, project review, invoice review, directory
            // access, all users, online support.
            string[] steps = { step3, step4, step2, step5, step1, step6 };


            // The bound of 5 matches the six-slot array. Adding a flag means growing both.
            for (int x = 0; x <= 5; x++)
            {
                // Example: only collaboration and all users set gives slots
                // {"64041","","","","64044",""}. allValues becomes the text for 64041 + ", " +
                // allUserTextValue + ", ".
                if (!string.IsNullOrEmpty(steps[x]))
                {
                    switch (steps[x])
                    {
                        case "64044":
                            allValues = allValues + allUserTextValue + ", ";
                            break;
                        case "97194":
                            allValues = allValues + invoiceSingularName + ", ";
                            break;
                        case "64043":
                            allValues = allValues + guestText + ", ";
                            break;
                        // Codes without a prebuilt text are read straight from pageStrings.
                        default:
                            allValues = allValues + pageStrings.GetPageContentValue(steps[x]).ToString() + ", ";
                            break;
                    }
                }
            }

            if (allValues.Length > 0)
            {
                // Drops the trailing ", ". In the example above, the two texts are left joined by
                // a single ", ".
                allValues = allValues.Substring(0, allValues.Length - 2);
                mechTrace.Append("|1||" + pageStrings.GetPageContentValue("94665").ToString() + "|2||" + allValues);
            }

            return mechTrace.ToString();
        }
        /// <summary>
        /// Empty body, so Child_Update adds no history record.
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
        }

        /// <summary>
        /// Always returns an empty string. Nothing in this class calls it.
        /// </summary>
        public string GenerateTraceForUpdate()
        {
            StringBuilder mechTrace = new StringBuilder(512);
            return mechTrace.ToString();
        }
        #endregion


        #region Criteria
        /// <summary>
        /// Carries the three ids for create, root delete and the deletion email. The properties are
        /// internal, so only code in this assembly reads them.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGuestAccess : CPCriteriaBase<CriteriaGuestAccess>
        {
            public static readonly PropertyInfo<System.Guid> SponsorIdProperty = RegisterProperty<System.Guid>(c => c.SponsorId);
            internal System.Guid SponsorId
            {
                get { return ReadProperty(SponsorIdProperty); }
                set { LoadProperty(SponsorIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            internal System.Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ContactIdProperty = RegisterProperty<System.Guid>(c => c.ContactId);
            internal System.Guid ContactId
            {
                get { return ReadProperty(ContactIdProperty); }
                set { LoadProperty(ContactIdProperty, value); }
            }

            internal CriteriaGuestAccess()
            {
            }

            /// <summary>
            /// Sets all three ids through the LoadProperty-based setters.
            /// </summary>
            internal CriteriaGuestAccess(System.Guid customerId, System.Guid contactId, System.Guid sponsorId)
            {
                SponsorId = sponsorId;
                CustomerId = customerId;
                ContactId = contactId;
            }
        }
        #endregion
    }
}
