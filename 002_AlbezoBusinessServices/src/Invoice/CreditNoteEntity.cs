/*
 * Holds one credit note raised against an invoice, as a CSLA business object with managed
 * properties, validation rules and data portal methods. NewCreditNote builds a note from the
 * invoice's defaults. GetCreditNote and GetCreditNoteByInvoiceId read one row from a single stored
 * procedure, using a type flag to choose the key. Save then routes to the insert, update or delete
 * procedure, each run in its own transaction. Rules are registered only when page content loads,
 * and edits are rejected unless the status code is "D". Locks are taken on the note's engagement
 * under the "ENI" lock type, not on the note itself, and History is read from the database on
 * first access.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using Csla;
using Albezo.CommonServices.BO;
using System.Data;
using Csla.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.MetaDataV2;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.Common;
using Albezo.BusinessServices.Invoice;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Xml.Serialization;
using Csla.Core;


namespace Albezo.BusinessServices.Invoice
{
    #region Info Classes

    /// <summary>
    /// Marked [Serializable] so the data portal can move the object between client and server;
    /// IRecordLock is met by the lock members at the end of the class.
    /// </summary>
    [Serializable()]
    public class CreditNoteEntity : CPBusinessBase<CreditNoteEntity>, IRecordLock
    {
        #region Business Methods

        #region Properties

        /// <summary>
        /// Read-only to callers: the value is loaded only by DataPortal_Create, from the invoice
        /// defaults, or by Fetch, from the BillingOfficeID and BODescription columns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> BillingOfficeIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.BillingOfficeID);
        public IdentityField<System.Guid> BillingOfficeID
        {
            get
            {
                return GetProperty(BillingOfficeIDProperty);
            }
        }

        /// <summary>
        /// Read-only; besides being written on insert, its Id is the record key used by every lock
        /// method at the end of the class.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> EngagementIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.EngagementID);
        public IdentityField<System.Guid> EngagementID
        {
            get
            {
                return GetProperty(EngagementIDProperty);
            }
        }

        /// <summary>
        /// On create this pairs the invoice id passed to NewCreditNote with the invoice number from
        /// the defaults; its Id feeds both invoice-command rules.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> InvoiceIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.InvoiceID);
        public IdentityField<System.Guid> InvoiceID
        {
            get
            {
                return GetProperty(InvoiceIDProperty);
            }
        }

        /// <summary>
        /// A plain Guid rather than an IdentityField, so it is passed to the procedures directly
        /// instead of through DBValue; it is generated in DataPortal_Create and is the key for
        /// update, delete and the History lookup.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> CreditNoteIDProperty = RegisterProperty<System.Guid>(p => p.CreditNoteID);
        public System.Guid CreditNoteID
        {
            get
            {
                return GetProperty(CreditNoteIDProperty);
            }
        }

        /// <summary>
        /// Settable, but ValidateCreditNoteFormat flags any value whose Id differs from the
        /// invoice's default credit note format.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreditNoteFormatIDProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreditNoteFormatID);
        public IdentityField<System.Guid> CreditNoteFormatID
        {
            get
            {
                return GetProperty(CreditNoteFormatIDProperty);
            }
            set
            {
                SetProperty(CreditNoteFormatIDProperty, value);
            }
        }

        /// <summary>
        /// Limited to 255 characters, checked for special characters, and flagged whenever the
        /// status code is not exactly "D".
        /// </summary>
        public static readonly PropertyInfo<string> CreditNoteReasonProperty = RegisterProperty<string>(p => p.CreditNoteReason);
        public string CreditNoteReason
        {
            get
            {
                return GetProperty(CreditNoteReasonProperty);
            }
            set
            {
                SetProperty(CreditNoteReasonProperty, value);
            }
        }

        public static readonly PropertyInfo<string> CreditNoteDescriptionProperty = RegisterProperty<string>(p => p.CreditNoteDescription);
        public string CreditNoteDescription
        {
            get
            {
                return GetProperty(CreditNoteDescriptionProperty);
            }
            set
            {
                SetProperty(CreditNoteDescriptionProperty, value);
            }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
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
        /// Read-only; on create it is copied from the invoice total in the defaults, and it is sent
        /// on insert but not on update.
        /// </summary>
        public static readonly PropertyInfo<decimal> CreditAmountProperty = RegisterProperty<decimal>(p => p.CreditAmount);
        public decimal CreditAmount
        {
            get
            {
                return GetProperty(CreditAmountProperty);
            }
        }

        /// <summary>
        /// Status.Id is the code tested by the rules and stored through DBValue; Status.Name is
        /// only display text, taken from the invoice defaults on create and from StatusDescription
        /// on fetch.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> StatusProperty = RegisterProperty<IdentityField<string>>(p => p.Status);
        public IdentityField<string> Status
        {
            get
            {
                return GetProperty(StatusProperty);
            }
        }

        /// <summary>
        /// Nullable because the column may be empty; loaded only by Fetch and never written back by
        /// this class.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> StatusChangedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.StatusChangedBy);
        public IdentityField<System.Guid?> StatusChangedBy
        {
            get
            {
                return GetProperty(StatusChangedByProperty);
            }
        }

        public static readonly PropertyInfo<SmartDate> StatusChangedDateProperty = RegisterProperty<SmartDate>(p => p.StatusChangedDate);
        public SmartDate StatusChangedDate
        {
            get
            {
                return GetProperty(StatusChangedDateProperty);
            }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid?>> PrintedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.PrintedBy);
        public IdentityField<System.Guid?> PrintedBy
        {
            get
            {
                return GetProperty(PrintedByProperty);
            }
        }

        /// <summary>
        /// Like PrintedBy, filled only from the database row; a new note keeps the SmartDate
        /// default until fetched.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PrintedDateProperty = RegisterProperty<SmartDate>(p => p.PrintedDate);
        public SmartDate PrintedDate
        {
            get
            {
                return GetProperty(PrintedDateProperty);
            }
        }


        /// <summary>
        /// Settable and validated like the reason and description, including the edit check on
        /// status "D".
        /// </summary>
        public static readonly PropertyInfo<string> StatusChangeReasonProperty = RegisterProperty<string>(p => p.StatusChangeReason);
        public string StatusChangeReason
        {
            get
            {
                return GetProperty(StatusChangeReasonProperty);
            }
            set
            {
                SetProperty(StatusChangeReasonProperty, value);
            }
        }

        /// <summary>
        /// Required by DateRequiredRule; a new note starts with today's date.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreditNoteDateProperty = RegisterProperty<SmartDate>(p => p.CreditNoteDate);
        public SmartDate CreditNoteDate
        {
            get
            {
                return GetProperty(CreditNoteDateProperty);
            }
            set
            {
                SetProperty(CreditNoteDateProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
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

        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        public IdentityField<System.Guid?> UpdatedBy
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

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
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
        /// The stored deletion flag read from the Deleted column; calling Delete() sets CSLA's
        /// IsDeleted, not this value.
        /// </summary>
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public bool Deleted
        {
            get
            {
                return GetProperty(DeletedProperty);
            }
        }

        /// <summary>
        /// Loaded only by Fetch, so a note built by NewCreditNote holds the default until it has
        /// been saved and read back.
        /// </summary>
        public static readonly PropertyInfo<string> HTMLtextProperty = RegisterProperty<string>(p => p.HTMLtext);
        public string HTMLtext
        {
            get
            {
                return GetProperty(HTMLtextProperty);
            }
        }

        public static readonly PropertyInfo<string> XMLTextProperty = RegisterProperty<string>(p => p.XMLText);
        public string XMLText
        {
            get
            {
                return GetProperty(XMLTextProperty);
            }
        }

        public static readonly PropertyInfo<bool> SentBackToDraftProperty = RegisterProperty<bool>(p => p.SentBackToDraft);
        public bool SentBackToDraft
        {
            get
            {
                return GetProperty(SentBackToDraftProperty);
            }
        }

        /// <summary>
        /// Together with MaximumAmount and TotalAmount, filled from the invoice defaults on create
        /// or from the row on fetch.
        /// </summary>
        public static readonly PropertyInfo<bool> InvoiceMaximumProperty = RegisterProperty<bool>(p => p.InvoiceMaximum);
        public bool InvoiceMaximum
        {
            get
            {
                return GetProperty(InvoiceMaximumProperty);
            }
        }

        /// <summary>
        /// Nullable; a null value means Exceeds can never report true.
        /// </summary>
        public static readonly PropertyInfo<Decimal?> MaximumAmountProperty = RegisterProperty<Decimal?>(p => p.MaximumAmount);
        public Decimal? MaximumAmount
        {
            get
            {
                return GetProperty(MaximumAmountProperty);
            }
        }

        public static readonly PropertyInfo<decimal> TotalAmountProperty = RegisterProperty<decimal>(p => p.TotalAmount);
        public decimal TotalAmount
        {
            get
            {
                return GetProperty(TotalAmountProperty);
            }
        }

        /// <summary>
        /// Loaded from the defaults or the row; none of the rules in this class reads it.
        /// </summary>
        public static readonly PropertyInfo<bool> IsValidFormatProperty = RegisterProperty<bool>(p => p.IsValidFormat);
        public bool IsValidFormat
        {
            get
            {
                return GetProperty(IsValidFormatProperty);
            }
        }
        #endregion

        #region Logic Properties

        /// <summary>
        /// True only when a maximum exists and the total is strictly greater, e.g. maximum 1000 and
        /// total 1200 gives true, total 1000 gives false, and a null maximum gives false whatever
        /// the total.
        /// </summary>
        public bool Exceeds
        {
            get
            {
                if (MaximumAmount != null)
                {
                    return TotalAmount > (decimal)MaximumAmount;
                }
                else
                {
                    return false;
                }
            }
        }

        public string InvoiceFormat { get; set; }

        #endregion

        #region Child Collections

        /// <summary>
        /// Lazy child list: nothing is loaded until History is first read.
        /// </summary>
        public static readonly PropertyInfo<CreditNoteHistoryInfoList> HistoryProperty = RegisterProperty<CreditNoteHistoryInfoList>(c => c.History);
        public CreditNoteHistoryInfoList History
        {
            get
            {
                // FieldExists stays false until LoadProperty runs, so the database query happens
                // once per object; later reads return the cached list.
                if (!FieldManager.FieldExists(HistoryProperty))
                {
                    // ReadProperty is used for the key so the read bypasses authorization checks;
                    // for a new note the query runs with the freshly generated id.
                    LoadProperty(HistoryProperty, CreditNoteHistoryInfoList.GetItems(ReadProperty(CreditNoteIDProperty)));
                    // Raised so bound views see the list that has just appeared.
                    OnPropertyChanged(HistoryProperty);
                }
                return GetProperty(HistoryProperty);
            }
        }

        #endregion

        #endregion

        #region Overrides

        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // The base rules are added first, then page content for the two ids in the list is
            // loaded in one command, which also returns metadata.
            base.AddBusinessRules();
            var pageContentIds = new MobileList<string> { "99999", "99998" };
            var cmd = BusinessRulesLoaderCommand.Execute(pageContentIds);
            // Only PageContent is used by AddRules; the metadata argument is passed in but not
            // read there.
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // When page content fails to load, none of the rules below are registered, including
            // the creation and format checks.
            if (pc != null)
            {
                // The captions come from page content keys; the quoted numbers are message ids
                // handed to the shared rule classes.
                BusinessRules.AddRule(new DateRequiredRule(CreditNoteDateProperty, pc.GetPageContentValue("X-CreditNoteDate"), "75170"));
                BusinessRules.AddRule(new StringMaxLengthRule(CreditNoteReasonProperty, pc.GetPageContentValue("X-CreditNoteReason"), "90521", 255));
                BusinessRules.AddRule(new StringMaxLengthRule(CreditNoteDescriptionProperty, pc.GetPageContentValue("X-CreditNoteDescription"), "90493", 255));
                BusinessRules.AddRule(new StringMaxLengthRule(StatusChangeReasonProperty, pc.GetPageContentValue("X-StatusChangeReason"), "90521", 255));
                BusinessRules.AddRule(new ValidateSpecialCharRule(CreditNoteReasonProperty, pc.GetPageContentValue("X-CreditNoteReason"), "96211"));
                BusinessRules.AddRule(new ValidateSpecialCharRule(CreditNoteDescriptionProperty, pc.GetPageContentValue("CreditNoteDescription"), "96211"));
                BusinessRules.AddRule(new ValidateSpecialCharRule(StatusChangeReasonProperty, pc.GetPageContentValue("StatusChangeReason"), "96211"));
                // Registered with a null primary property, so any error lands on the object rather
                // than a field; the second argument puts it in a named rule set, so it runs only
                // while that rule set is selected.
                BusinessRules.AddRule(new CanCreditNoteBeCreated(null, "X-Credit note cannnot be created"), "CanCreditNoteBeCreated");
                // One modification rule per editable text or date field, so each field gets its
                // own error when the status blocks edits.
                BusinessRules.AddRule(new CanCreditNoteBeModified(CreditNoteDateProperty, pc.GetPageContentValue("X-CreditNoteDate"), "", -1));
                BusinessRules.AddRule(new CanCreditNoteBeModified(CreditNoteReasonProperty, pc.GetPageContentValue("X-CreditNoteReason"), "", -1));
                BusinessRules.AddRule(new CanCreditNoteBeModified(CreditNoteDescriptionProperty, pc.GetPageContentValue("X-CreditNoteDescription"), "", -1));
                BusinessRules.AddRule(new CanCreditNoteBeModified(StatusChangeReasonProperty, pc.GetPageContentValue("X-StatusChangeReason"), "", -1));
                // Empty caption and page content id because the rule looks up its message with a
                // fixed key.
                BusinessRules.AddRule(new ValidateCreditNoteFormat(CreditNoteFormatIDProperty, "", "", -1));
            }
        }
        /// <summary>
        /// Object-level rule that asks the invoice command whether the invoice may receive a credit
        /// note.
        /// </summary>
        private class CanCreditNoteBeCreated : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "X-Credit note cannnot be created";

            /// <summary>
            /// Used by AddRules; pageContentId is fixed to the constant and the API error code to
            /// -9, while the caller's text becomes the field caption.
            /// </summary>
            public CanCreditNoteBeCreated(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            { }

            public CanCreditNoteBeCreated(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                var target = (CreditNoteEntity)context.Target;
                var isValid = true;
                // One server call per rule run; a false BResult is the only way this rule reports
                // an error.
                if (!InvoiceCommand.CanCreditNoteBeCreated(target.InvoiceID.Id).BResult)
                    isValid = false;

                //if the record in invalid, update the result set
                if (!isValid)
                {
                    // The message text is fetched by PageContentId on each failure rather than
                    // taken from the page content already loaded in AddRules.
                    string message = PageContentNameValueList.GetStrings(new string[] { PageContentId }).GetPageContentValue(PageContentId);
                    context.AddErrorResult(message);
                }
            }
        }
        /// <summary>
        /// Per-field rule that blocks edits by status; it runs whenever its primary property
        /// changes and on every full rule check.
        /// </summary>
        private class CanCreditNoteBeModified : CPBusinessRule
        {
            public CanCreditNoteBeModified(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                // Declaring the primary property as input makes its current value available to the
                // rule context.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (CreditNoteEntity)context.Target;
                // Case-sensitive match: only an exact "D" passes, whereas DataPortal_Fetch
                // compares the stored status ignoring case.
                if (target.Status.Id != "D")
                {
                    var message = "X-The credit note is in not editable status, credit note date, description, reason and format cannot be modified.";
                    context.AddErrorResult(PrimaryProperty, message);
                }
                   
            }
        }

        /// <summary>
        /// Compares the chosen format with the invoice's default credit note format.
        /// </summary>
        private class ValidateCreditNoteFormat : CPBusinessRule
        {
            public ValidateCreditNoteFormat(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (CreditNoteEntity)context.Target;
                // Fetches the invoice defaults again on every run, so each change to
                // CreditNoteFormatID costs a server call.
                var invoice = InvoiceCommand.GetInvoiceDefaultsForCreditNote(target.InvoiceID.Id);
                // Compares only the Id parts of the two identity fields; display names play no
                // part.
                if (!target.CreditNoteFormatID.Id.Equals(invoice.GetInvoiceDefaultsForCreditNoteResult.CreditNoteFormat.Id))
                {
                    var message = PageContentNameValueList.GetStrings(new string[] { "53318" }).GetPageContentValue("53318");
                    context.AddErrorResult(PrimaryProperty, message);
                }

            }
        }

        #endregion

        public CreditNoteEntity()
        {
            // With IEditableObject disabled, data binding's begin, cancel and end edit calls no
            // longer take snapshots or undo changes on this object.
            DisableIEditableObject = true;
        }

        #region Factory Methods

        public static CreditNoteEntity NewCreditNote(Guid invoiceId)
        {

            // Goes to DataPortal_Create with the invoice id as the single criteria value.
            return DataPortal.Create<CreditNoteEntity>(new SingleCriteria<CreditNoteEntity, Guid>(invoiceId));
        }


        public static CreditNoteEntity GetCreditNote(Guid creditNoteId)
        {
            // Both fetch factories share one criteria class; the type flag decides whether the id
            // is read as a credit note id or an invoice id.
            return DataPortal.Fetch<CreditNoteEntity>(new CriteriaGetCreditNote(creditNoteId, CriteriaGetCreditNote.GetCreditNoteByType.CreditNote));
        }

        public static CreditNoteEntity GetCreditNoteByInvoiceId(Guid invoiceId)
        {
            // Throws RecordNotFoundException when the procedure returns no row for this invoice.
            return DataPortal.Fetch<CreditNoteEntity>(new CriteriaGetCreditNote(invoiceId,CriteriaGetCreditNote.GetCreditNoteByType.Invoice));
        }


        /// <summary>
        /// Loads the note, marks it for deletion, then saves it. Save routes to
        /// DataPortal_DeleteSelf once the object is marked for deletion.
        /// </summary>
        public static void DeleteCreditNote(Guid creditNoteId)
        {
            // Fails with RecordNotFoundException before anything is deleted if the id does not
            // exist.
            var creditNote = GetCreditNote(creditNoteId);
            creditNote.Delete();
            // This tests CSLA's IsDeleted, not the stored Deleted column.
            if (creditNote.IsDeleted)
            {
                creditNote.Save();
            }
        }

        #endregion

        #region Data Access

        #region Create

        protected void InitializeLists()
        {
                
        }

        /// <summary>
        /// RunLocal makes the data portal run this method in the caller's process instead of on a
        /// remote server.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<CreditNoteEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // One defaults call supplies every invoice-derived value loaded below.
            var invoice = InvoiceCommand.GetInvoiceDefaultsForCreditNote(criteria.Value);
            // The key is created here and sent unchanged by DataPortal_Insert.
            LoadProperty(CreditNoteIDProperty, Guid.NewGuid());
            LoadProperty(EngagementIDProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.EngagementId);
            LoadProperty(BillingOfficeIDProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.BillingOfficeId);
            // Builds the identity from the criteria id plus the invoice number so the display text
            // is filled without a separate lookup.
            LoadProperty(InvoiceIDProperty, new IdentityField<Guid>(criteria.Value,invoice.GetInvoiceDefaultsForCreditNoteResult.InvoiceNumber ));
            LoadProperty(CreditNoteFormatIDProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.CreditNoteFormat);
            LoadProperty(CreditAmountProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.InvoiceTotal);
            // DateTime.Today has no time part, so the stored date starts at midnight.
            LoadProperty(CreditNoteDateProperty, (SmartDate)DateTime.Today);
            // A new note starts with status code "D", so the modification rules pass for it; the
            // description comes from the defaults' Status value.
            LoadProperty(StatusProperty, new IdentityField<string>("D", invoice.GetInvoiceDefaultsForCreditNoteResult.Status));
            LoadProperty(InvoiceMaximumProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.InvoiceMaximum);
            LoadProperty(MaximumAmountProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.MaximumAmount);
            LoadProperty(TotalAmountProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.TotalAmount);
            LoadProperty(IsValidFormatProperty, invoice.GetInvoiceDefaultsForCreditNoteResult.IsValidFormat);

            // Runs every rule in the default set, so ValidateCreditNoteFormat calls the invoice
            // command a second time during create.
            BusinessRules.CheckRules();
        }
        #endregion

        #region Fetch

        /// <summary>
        /// Loads one note by credit note id or invoice id, depending on the criteria's type flag.
        /// </summary>
        private void DataPortal_Fetch(CriteriaGetCreditNote criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            var db = CPUtilities.CreateDatabase();
            var command = CPUtilities.GetStoredProcCommand(db, "daCreditNoteEdit_GetPK");
            db.AddInParameter(command, "@pkId", DbType.Guid, criteria.PkId);
            // Only the two enum values are handled; any other flag would leave @type unset.
            if (criteria.GetByType == CriteriaGetCreditNote.GetCreditNoteByType.CreditNote)
            {
                db.AddInParameter(command, "@type", DbType.String, "CREDITNOTE");
            }
            else if (criteria.GetByType == CriteriaGetCreditNote.GetCreditNoteByType.Invoice)
            {
                db.AddInParameter(command, "@type", DbType.String, "INVOICE");
            }
         
            using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
            {
                // Only the first row is used; any further rows the procedure returns are ignored.
                if (reader.Read())
                {
                    Fetch(reader);
                }
                else
                {
                    throw new RecordNotFoundException();
                }
            }

            // A stored status of "D", in any case, marks the object dirty without raising change
            // events, so Save on an unedited note in that status still runs DataPortal_Update.
            if (ReadProperty(StatusProperty).DBValue.ToString().Equals("D", StringComparison.InvariantCultureIgnoreCase))
            {
                MarkDirty(true);
            }

            // Rules are checked after loading so broken rules, such as a blocked edit status, show
            // immediately.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps the reader's columns to properties; the GetIdentityField overloads with three names
        /// also carry an alternate name column.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BillingOfficeIDProperty, reader.GetIdentityField("BillingOfficeID", "BODescription"));
            LoadProperty(EngagementIDProperty, reader.GetIdentityField("EngagementID", "EngagementName", "EngagementAlternateName"));
            LoadProperty(InvoiceIDProperty, reader.GetIdentityField("InvoiceID", "InvoiceNumber"));
            LoadProperty(CreditNoteIDProperty, reader.GetGuid("CreditNoteID"));
            LoadProperty(CreditNoteFormatIDProperty, reader.GetIdentityField("CreditNoteFormatID", "InvoiceFormat"));
            LoadProperty(CreditNoteReasonProperty, reader.GetString("CreditNoteReason"));
            LoadProperty(CreditNoteDescriptionProperty, reader.GetString("CreditNoteDescription"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // Nullable identity fields are used for people who may not exist yet, such as no
            // update, print or status change so far.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(PrintedByProperty, reader.GetNullableIdentityField("PrintedBy", "PrintedByName", "PrintedByAlternateName"));
            LoadProperty(PrintedDateProperty, reader.GetSmartDate("PrintedDate"));
            LoadProperty(StatusChangedByProperty, reader.GetNullableIdentityField("StatusChangedBy", "StatusChangedByName", "StatusChangedByAlternateName"));
            LoadProperty(StatusChangedDateProperty, reader.GetSmartDate("StatusChangedDate"));
            LoadProperty(CreditAmountProperty, reader.GetDecimal("CreditAmount"));
            LoadProperty(StatusProperty, reader.GetCodeField("Status", "StatusDescription"));
            LoadProperty(StatusChangeReasonProperty, reader.GetString("StatusChangeReason"));
            LoadProperty(CreditNoteDateProperty, reader.GetSmartDate("CreditNoteDate"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(HTMLtextProperty, reader.GetString("HTMLtext"));
            LoadProperty(XMLTextProperty, reader.GetString("XMLText"));
            LoadProperty(InvoiceMaximumProperty, reader.GetBoolean("InvoiceMaximum"));
            // MaximumAmount uses the nullable reader so an empty column becomes null, which
            // Exceeds treats as no limit.
            LoadProperty(MaximumAmountProperty, reader.GetNullableDecimal("MaximumAmount"));
            LoadProperty(TotalAmountProperty, reader.GetDecimal("TotalAmount"));
            LoadProperty(IsValidFormatProperty, reader.GetBoolean("IsValidFormat"));
        }
        #endregion

        #region Insert

        /// <summary>
        /// Reached from Save on a new object; the audit fields are filled before the procedure
        /// call.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // The logged-in user must be present in GlobalContext as a Guid string; a missing
            // entry throws NullReferenceException and a malformed one FormatException.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var db = CPUtilities.CreateDatabase();

            // An explicit connection and transaction wrap the single procedure call; a failure
            // rolls back and rethrows so the caller sees the original error.
            using (var conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                DbTransaction trans = conn.BeginTransaction();
                {
                    try
                    {
                        using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daCreditNote_Insert"))
                        {
                            // The command must be tied to this connection and transaction,
                            // otherwise it would run outside the transaction.
                            command.Connection = conn;
                            command.Transaction = trans;
                            db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                            db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                            db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty).DBValue);
                            // Identity fields go through DBValue, while the plain Guid and scalar
                            // properties are passed as they are.
                            db.AddInParameter(command, "@CreditNoteID", DbType.Guid, ReadProperty(CreditNoteIDProperty));
                            db.AddInParameter(command, "@CreditNoteFormatID", DbType.Guid, ReadProperty(CreditNoteFormatIDProperty).DBValue);
                            db.AddInParameter(command, "@CreditNoteReason", DbType.String, ReadProperty(CreditNoteReasonProperty));
                            db.AddInParameter(command, "@CreditNoteDescription", DbType.String, ReadProperty(CreditNoteDescriptionProperty));
                            db.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                            db.AddInParameter(command, "@CreditAmount", DbType.Decimal, ReadProperty(CreditAmountProperty));
                            db.AddInParameter(command, "@CreditNoteDate", DbType.DateTime, ReadProperty(CreditNoteDateProperty).DBValue);
                            db.AddInParameter(command, "@Status", DbType.String, ReadProperty(StatusProperty).DBValue);
                            command.ExecuteNonQuery();
                        }

                        trans.Commit();
                    }
                    catch (Exception)
                    {
                        trans.Rollback();
                        throw;
                    }
                    finally
                    {
                        // Closing in finally releases the connection even after a rollback; the
                        // using block would dispose it as well.
                        conn.Close();
                    }
                }

            }

        }

        #endregion

        #region Update

        /// <summary>
        /// Reached from Save on a dirty, existing object, including a freshly fetched note in
        /// status "D".
        /// </summary>
        protected override void DataPortal_Update()
        {
            // The updating user is taken from GlobalContext with the same parse rules as in
            // DataPortal_Insert.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            
            var db = CPUtilities.CreateDatabase();

            using (var conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                DbTransaction trans = conn.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daCreditNote_Update"))
                    {
                        command.Connection = conn;
                        command.Transaction = trans;
                        db.AddInParameter(command, "@CreditNoteFormatID", DbType.Guid, ReadProperty(CreditNoteFormatIDProperty).DBValue);
                        db.AddInParameter(command, "@CreditNoteReason", DbType.String, ReadProperty(CreditNoteReasonProperty));
                        db.AddInParameter(command, "@CreditNoteDescription", DbType.String, ReadProperty(CreditNoteDescriptionProperty));
                        db.AddInParameter(command, "@CreditNoteDate", DbType.DateTime, ReadProperty(CreditNoteDateProperty).DBValue);
                        db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(command, "@CreditNoteID", DbType.Guid, ReadProperty(CreditNoteIDProperty));
                        db.AddInParameter(command, "@Status", DbType.String, ReadProperty(StatusProperty).DBValue);
                        // InvoiceFormat holds whatever the caller set, since no load path fills
                        // it.
                        db.AddInParameter(command, "@InvoiceFormat", DbType.String, InvoiceFormat);
                        // Language and company profile come from GlobalContext rather than the
                        // object.
                        db.AddInParameter(command, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"]);
                        // True only when the profile uppercases to exactly "ITD", e.g. "itd" gives
                        // true and "ITD2" gives false; a missing profile entry throws.
                        db.AddInParameter(command, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
                        command.ExecuteNonQuery();
                    }
                    trans.Commit();
                }
                catch (Exception)
                {
                    trans.Rollback();
                    throw;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        #endregion
        #region Delete

        protected override void DataPortal_DeleteSelf()
        {
            // Wraps the object's own key so the shared delete path can be used from Save after
            // Delete().
            DataPortal_Delete(new SingleCriteria<CreditNoteEntity, Guid>(ReadProperty(CreditNoteIDProperty)));
        }

        /// <summary>
        /// Reads the key from the loaded CreditNoteID property; when called from
        /// DataPortal_DeleteSelf the criteria carries that same value.
        /// </summary>
        private void DataPortal_Delete(SingleCriteria<CreditNoteEntity, Guid> criteria)
        {
            // The deleting user is recorded and passed as @UpdatedBy.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var db = CPUtilities.CreateDatabase();

            using (var conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                DbTransaction trans = conn.BeginTransaction();
                try
                {
                    // Runs inside the same commit, rollback and close pattern as insert and
                    // update.
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daCreditNote_Delete"))
                    {
                        command.Connection = conn;
                        command.Transaction = trans;
                        db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(command, "@CreditNoteId", DbType.Guid, ReadProperty(CreditNoteIDProperty));
                        command.ExecuteNonQuery();
                    }
                    trans.Commit();
                }
                catch (Exception)
                {
                    trans.Rollback();
                    throw;
                }
                finally
                {
                    conn.Close();
                }
            }
        }
        #endregion

        #endregion
        #region Criteria Classes

        /// <summary>
        /// Fetch criteria pairing an id with a flag that tells the procedure which key the id is.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetCreditNote : CPCriteriaBase<CriteriaGetCreditNote>
        {
            internal CriteriaGetCreditNote(Guid guidId, GetCreditNoteByType getByType)
            {
                // PkId holds the credit note id or the invoice id, as GetByType indicates.
                PkId = guidId;
                GetByType = getByType;
            }

            /// <summary>
            /// PkId is a registered property, while GetByType is a plain auto-property.
            /// </summary>
            public static readonly PropertyInfo<Guid> PkIdProperty = RegisterProperty<Guid>(c => c.PkId);
            internal Guid PkId
            {
                get
                {
                    return ReadProperty(PkIdProperty);
                }
                set
                {
                    LoadProperty(PkIdProperty, value);
                }
            }

            internal enum GetCreditNoteByType
            {
                 Invoice,
                 CreditNote
            }

            internal GetCreditNoteByType GetByType { get; set; }
        }

        #endregion
        #region IRecordLock implementation

        /// <summary>
        /// Returns the RecordLockEntity transactional object associated with this object, if there is one.
        /// Otherwise, returns null.
        /// </summary>
        public RecordLockEntity RecordLock
        {
            get
            {
                return GetProperty(RecordLockProperty);
            }
        }

        /// <summary>
        /// Holds the lock entity from the last acquire or read; it stays null until one of those
        /// calls runs.
        /// </summary>
        public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);

        /// <summary>
        /// Attempts to lock the engagement of this object for exclusive access using the ENI lock type.
        /// </summary>
        public void AquireLock()
        {
            // The lock is taken on the engagement's id and name, so it covers everything locked
            // under that engagement id, not only this note.
            LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("ENI", this.EngagementID.Id, this.EngagementID.Name));
        }

        /// <summary>
        /// Attempts to aquire an exclusive lock on the specified ENI.
        /// </summary>
        public static void AquireLock(Guid itemId, string itemDescription)
        {
            // Takes the lock without storing the result, as there is no instance to hold it.
            RecordLockEntity.LockRecord("ENI", itemId, itemDescription);
        }

        /// <summary>
        /// Attempts to release a lock this object may have obtained.
        /// </summary>
        public void ReleaseLock()
        {
            // Released without a description and with false as the last argument.
            RecordLockEntity.UnLockRecord("ENI", this.EngagementID.Id, "", false);

            // Reads the lock state again so RecordLock no longer holds the entity from before the
            // release.
            ReadLock();
        }

        /// <summary>
        /// Attempts to release a lock on the specified ENI.
        /// </summary>
        public static void ReleaseLock(Guid itemId)
        {
            // Releases the lock on the given id with the same arguments as the instance version.
            RecordLockEntity.UnLockRecord("ENI", itemId, "", false);
        }

        /// <summary>
        /// Determines if this object has an associated lock, and updates the RecordLock property appropriately.
        /// </summary>
        public void ReadLock()
        {
            // Replaces RecordLock with whatever lock the store reports for the engagement id.
            LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("ENI", this.EngagementID.Id));
        }
        #endregion
    }
    #endregion
}
