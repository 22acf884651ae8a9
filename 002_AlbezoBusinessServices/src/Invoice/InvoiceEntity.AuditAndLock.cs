/*
 * Writes invoice audit rows and manages the engagement record lock for an invoice entity.
 * SetupPropertyTracking stores the loaded field values in OriginalValues. InsertInvoiceAudit later
 * compares the current values with that stored set and inserts one InvoiceAudit row inside the
 * caller's database transaction when the invoice is new, when a compared value differs, or when
 * the Updates text is non-empty. For an existing invoice the stored set must be in place before an
 * audit runs, because the comparison reads it by key. The lock methods take, read and release an
 * "ENI" lock through RecordLockEntity, and ReleaseLock reloads RecordLock afterwards.
 */
using System;
using System.Data;
using System.Diagnostics;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Csla.Serialization;
using Csla.Data;
using Csla.Serialization.Mobile;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.Locking;


namespace Albezo.BusinessServices.Invoice
    {
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        #region Private Constants

        /// <summary>
        /// Holds the SQL text used by InsertInvoiceAudit and is visible only inside InvoiceEntity.
        /// </summary>
        private static class Constants
        {
            /// <summary>
            /// The column and parameter lists run in the same order. CreatedOn takes the server's
            /// GetDate() instead of a parameter, so the audit time comes from the database clock
            /// and the command carries 22 parameters for 23 columns. Adding a column means editing
            /// both lists and adding a matching AddInParameter call.
            /// </summary>
            internal const string InvoiceAuditInsertTpl = @"
INSERT INTO  InvoiceAudit (
             InvoiceAuditId 
            ,InvoiceId 
            ,Trace 
            ,Details 
            ,CreatedOn 
            ,CreatedBy 
            ,TimeTotal 
            ,WOTimeTotal 
            ,TimeTotalAdj 
            ,ExpenseTotal 
            ,WOExpenseTotal 
            ,ExpenseTotalAdj 
            ,FixedFeeTotal 
            ,ProductTotal 
            ,WOProductTotal 
            ,SupportTotal 
            ,WOSupportTotal 
            ,SupportTotalAdj 
            ,AdditionalItemsTotal 
            ,AdditionalItemsAdj 
            ,InvoiceTotal 
            ,TaxTotal 
            ,InvoiceDate 
) VALUES (
             @InvoiceAuditId 
            ,@InvoiceId 
            ,@Trace 
            ,@Details 
            ,GetDate() 
            ,@CreatedBy 
            ,@TimeTotal 
            ,@WOTimeTotal 
            ,@TimeTotalAdj 
            ,@ExpenseTotal 
            ,@WOExpenseTotal 
            ,@ExpenseTotalAdj 
            ,@FixedFeeTotal 
            ,@ProductTotal 
            ,@WOProductTotal 
            ,@SupportTotal 
            ,@WOSupportTotal 
            ,@SupportTotalAdj 
            ,@AdditionalItemsTotal 
            ,@AdditionalItemsAdj 
            ,@InvoiceTotal 
            ,@TaxTotal 
            ,@InvoiceDate 
)";
        }

        #endregion
        #region Business Methods

        #region Business Rules

        /// <summary>
        /// Insert a record to the InvoiceAudit table to track changes made to
        /// the invoice.  The invoice audit table was added to track changes
        /// to invoice financials.  The invoice audit record should only be created
        /// if the invoice is being created or the total of the invoice is being changed.
        /// </summary>
        /// <param name="tx">a database transaction</param>
        public void InsertInvoiceAudit(System.Data.Common.DbTransaction tx, bool newRecord)
        {
            // Stays false unless one branch of the chain below sets it. The chain stops at the
            // first hit, so no later field is compared once a difference is found. Example: if an
            // existing invoice's only change is TaxTotal going from 12.50 to 13.00, every earlier
            // test passes and the last branch catches it.
            bool auditEntryNeeded = false;

            // A new invoice always gets an audit row without reading OriginalValues. For an
            // existing invoice every later test reads OriginalValues by key, so
            // SetupPropertyTracking must have run first; a null dictionary or a missing key throws
            // rather than skipping the audit.
            if (newRecord)
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["InvoiceNumber"].Value.Equals(DisplayInvoiceID))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["InvoiceDate"].Value.Equals(InvoiceDate))
            {
                auditEntryNeeded = true;
            }
            else if (Updates.Length > 0)
            {
                // Non-empty Updates text forces a row even when every total is unchanged. That
                // text is written to the Details column.
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["TimeTotal"].Value.Equals(TimeTotal))
            {
                // From here each financial total is compared with its stored value. A change only
                // to Description, PaymentDueDate or another stored field outside this chain does
                // not by itself create an audit row.
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["WOTimeTotal"].Value.Equals(WOTimeTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["TimeTotalAdj"].Value.Equals(TimeTotalAdj))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["ExpenseTotal"].Value.Equals(ExpenseTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["WOExpenseTotal"].Value.Equals(WOExpenseTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["ExpenseTotalAdj"].Value.Equals(ExpenseTotalAdj))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["ProductTotal"].Value.Equals(ProductTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["WOProductTotal"].Value.Equals(WOProductTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["FixedFeeTotal"].Value.Equals(FixedFeeTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["SupportTotal"].Value.Equals(SupportTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["WOSupportTotal"].Value.Equals(WOSupportTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["SupportTotalAdj"].Value.Equals(SupportTotalAdj))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["AdditionalItemsTotal"].Value.Equals(AdditionalItemsTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["AdditionalItemsAdj"].Value.Equals(AdditionalItemsAdj))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["InvoiceTotal"].Value.Equals(InvoiceTotal))
            {
                auditEntryNeeded = true;
            }
            else if (!OriginalValues["TaxTotal"].Value.Equals(TaxTotal))
            {
                auditEntryNeeded = true;
            }

            if (auditEntryNeeded)
            {
                // The database object is used only to create the command and its parameters; the
                // connection and transaction come from tx below.
                var database = CPUtilities.CreateDatabase();

                // Each audit row gets a new key, so repeated saves of the same invoice each add a
                // row rather than replace one.
                Guid invoiceAuditId = Guid.NewGuid();
                // The template is passed on unchanged; nothing is appended before the command is
                // built.
                var sqlBuilder      = new System.Text.StringBuilder(Constants.InvoiceAuditInsertTpl);

                // Disposing the command at the end of the block leaves tx and its connection open
                // for the caller.
                using (var transactionalCommand = CPUtilities.GetSqlStringCommand(database, sqlBuilder.ToString()))
                {
                    // Binding to the caller's connection and transaction makes the insert commit
                    // or roll back together with the rest of the invoice save. tx must therefore
                    // still be open with a live connection when this runs.
                    transactionalCommand.Connection = tx.Connection;
                    transactionalCommand.Transaction = tx;
                    database.AddInParameter(transactionalCommand, "@InvoiceAuditId", DbType.Guid, invoiceAuditId);
                    database.AddInParameter(transactionalCommand, "@InvoiceId", DbType.Guid, ReadProperty(InvoiceIDProperty));
                    // Trace holds the display invoice number and Details holds the Updates text.
                    // Both are read through ReadProperty, so no property authorization rules run.
                    database.AddInParameter(transactionalCommand, "@Trace", DbType.String, ReadProperty(DisplayInvoiceIDProperty));
                    database.AddInParameter(transactionalCommand, "@Details", DbType.String, ReadProperty(UpdatesProperty));
                    // The creating user is parsed from the text of the LoggedInUser entry in
                    // Csla's GlobalContext. If that text is not a Guid, the constructor throws and
                    // nothing is inserted.
                    database.AddInParameter(transactionalCommand, "@CreatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    // These are the current values, so the row records the invoice as it stands
                    // after the change, not the stored originals.
                    database.AddInParameter(transactionalCommand, "@TimeTotal", DbType.Decimal, ReadProperty(TimeTotalProperty));
                    database.AddInParameter(transactionalCommand, "@WOTimeTotal", DbType.Decimal, ReadProperty(WOTimeTotalProperty));
                    database.AddInParameter(transactionalCommand, "@TimeTotalAdj", DbType.Decimal, ReadProperty(TimeTotalAdjProperty));
                    database.AddInParameter(transactionalCommand, "@ExpenseTotal", DbType.Decimal, ReadProperty(ExpenseTotalProperty));
                    database.AddInParameter(transactionalCommand, "@WOExpenseTotal", DbType.Decimal, ReadProperty(WOExpenseTotalProperty));
                    database.AddInParameter(transactionalCommand, "@ExpenseTotalAdj", DbType.Decimal, ReadProperty(ExpenseTotalAdjProperty));
                    database.AddInParameter(transactionalCommand, "@FixedFeeTotal", DbType.Decimal, ReadProperty(FixedFeeTotalProperty));
                    database.AddInParameter(transactionalCommand, "@ProductTotal", DbType.Decimal, ReadProperty(ProductTotalProperty));
                    database.AddInParameter(transactionalCommand, "@WOProductTotal", DbType.Decimal, ReadProperty(WOProductTotalProperty));
                    database.AddInParameter(transactionalCommand, "@SupportTotal", DbType.Decimal, ReadProperty(SupportTotalProperty));
                    database.AddInParameter(transactionalCommand, "@WOSupportTotal", DbType.Decimal, ReadProperty(WOSupportTotalProperty));
                    database.AddInParameter(transactionalCommand, "@SupportTotalAdj", DbType.Decimal, ReadProperty(SupportTotalAdjProperty));
                    database.AddInParameter(transactionalCommand, "@AdditionalItemsTotal", DbType.Decimal, ReadProperty(AdditionalItemsTotalProperty));
                    database.AddInParameter(transactionalCommand, "@AdditionalItemsAdj", DbType.Decimal, ReadProperty(AdditionalItemsAdjProperty));
                    database.AddInParameter(transactionalCommand, "@InvoiceTotal", DbType.Decimal, ReadProperty(InvoiceTotalProperty));
                    database.AddInParameter(transactionalCommand, "@TaxTotal", DbType.Decimal, ReadProperty(TaxTotalProperty));
                    // DBValue turns an empty SmartDate into DBNull, so an invoice with no date
                    // stores NULL.
                    database.AddInParameter(transactionalCommand, "@InvoiceDate", DbType.DateTime, ReadProperty(InvoiceDateProperty).DBValue);
                    // Any database exception propagates to the caller, which owns the transaction
                    // and its rollback.
                    transactionalCommand.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// This dictionary will contain the original values of the business object fields so they
        /// can be compared to other changes in various places associated with this object.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Setup the original values of the business object for use later when we need to check for changes.
        /// </summary>
        private void SetupPropertyTracking()
        {

            // A new dictionary on every call replaces the previous set, so calling this again
            // after a save resets what later comparisons treat as unchanged. It also keeps Add
            // from throwing on a duplicate key.
            OriginalValues = new MobileDictionary<string, IDataField>();

            // Keys here must match exactly the keys InsertInvoiceAudit reads. InvoiceNumber holds
            // the display invoice ID, not the InvoiceID Guid.
            DataField<string> invoiceNumberDataField = new DataField<string>(ReadProperty(DisplayInvoiceIDProperty));
            OriginalValues.Add("InvoiceNumber", invoiceNumberDataField);
            DataField<SmartDate> invoiceDateDataField = new DataField<SmartDate>(ReadProperty(InvoiceDateProperty));
            OriginalValues.Add("InvoiceDate", invoiceDateDataField);
            // The totals are decimal values, so each entry keeps the number it had here even when
            // the property changes later.
            DataField<decimal> timeTotalDataField = new DataField<decimal>(ReadProperty(TimeTotalProperty));
            OriginalValues.Add("TimeTotal", timeTotalDataField);
            DataField<decimal> woTimeTotalDataField = new DataField<decimal>(ReadProperty(WOTimeTotalProperty));
            OriginalValues.Add("WOTimeTotal", woTimeTotalDataField);
            DataField<decimal> timeTotalAdjDataField = new DataField<decimal>(ReadProperty(TimeTotalAdjProperty));
            OriginalValues.Add("TimeTotalAdj", timeTotalAdjDataField);
            DataField<decimal> expenseTotalDataField = new DataField<decimal>(ReadProperty(ExpenseTotalProperty));
            OriginalValues.Add("ExpenseTotal", expenseTotalDataField);
            DataField<decimal> woExpenseTotalDataField = new DataField<decimal>(ReadProperty(WOExpenseTotalProperty));
            OriginalValues.Add("WOExpenseTotal", woExpenseTotalDataField);
            DataField<decimal> expenseTotalAdjDataField = new DataField<decimal>(ReadProperty(ExpenseTotalAdjProperty));
            OriginalValues.Add("ExpenseTotalAdj", expenseTotalAdjDataField);
            DataField<decimal> fixedFeeTotalDataField = new DataField<decimal>(ReadProperty(FixedFeeTotalProperty));
            OriginalValues.Add("FixedFeeTotal", fixedFeeTotalDataField);
            DataField<decimal> productTotalDataField = new DataField<decimal>(ReadProperty(ProductTotalProperty));
            OriginalValues.Add("ProductTotal", productTotalDataField);
            DataField<decimal> woProductTotalDataField = new DataField<decimal>(ReadProperty(WOProductTotalProperty));
            OriginalValues.Add("WOProductTotal", woProductTotalDataField);
            DataField<decimal> supportTotalDataField = new DataField<decimal>(ReadProperty(SupportTotalProperty));
            OriginalValues.Add("SupportTotal", supportTotalDataField);
            DataField<decimal> woSupportTotalDataField = new DataField<decimal>(ReadProperty(WOSupportTotalProperty));
            OriginalValues.Add("WOSupportTotal", woSupportTotalDataField);
            DataField<decimal> supportTotalAdjDataField = new DataField<decimal>(ReadProperty(SupportTotalAdjProperty));
            OriginalValues.Add("SupportTotalAdj", supportTotalAdjDataField);
            DataField<decimal> additionalItemsTotalDataField = new DataField<decimal>(ReadProperty(AdditionalItemsTotalProperty));
            OriginalValues.Add("AdditionalItemsTotal", additionalItemsTotalDataField);
            DataField<decimal> additionalItemsAdjDataField = new DataField<decimal>(ReadProperty(AdditionalItemsAdjProperty));
            OriginalValues.Add("AdditionalItemsAdj", additionalItemsAdjDataField);
            DataField<decimal> invoiceTotalDataField = new DataField<decimal>(ReadProperty(InvoiceTotalProperty));
            OriginalValues.Add("InvoiceTotal", invoiceTotalDataField);
            DataField<decimal> taxTotalDataField = new DataField<decimal>(ReadProperty(TaxTotalProperty));
            OriginalValues.Add("TaxTotal", taxTotalDataField);

            // InsertInvoiceAudit does not read the entries from here down; they serve comparisons
            // made elsewhere.
            DataField<string> descriptionDataField = new DataField<string>(ReadProperty(DescriptionProperty));
            OriginalValues.Add("Description", descriptionDataField);
            DataField<string> updatesDataField = new DataField<string>(ReadProperty(UpdatesProperty));
            OriginalValues.Add("Updates", updatesDataField);
            DataField<SmartDate> paymentDueDateDataField = new DataField<SmartDate>(ReadProperty(PaymentDueDateProperty));
            OriginalValues.Add("PaymentDueDate", paymentDueDateDataField);

            DataField<string> ExchangeAppliedDataField = new DataField<string>(ReadProperty(ExchangeAppliedProperty));
            OriginalValues.Add("ExchangeApplied", ExchangeAppliedDataField);
            // The format and remit-to address are stored as the text of their Id rather than as
            // objects, so any comparison against these entries must use the same Id.ToString()
            // text.
            DataField<string> invoiceFormatIdDataField = new DataField<string>(ReadProperty(InvoiceFormatIdProperty).Id.ToString());
            OriginalValues.Add("InvoiceFormatId", invoiceFormatIdDataField);
            DataField<string> remitToAddressDataField = new DataField<string>(ReadProperty(RemitToAddressProperty).Id.ToString());
            OriginalValues.Add("RemitToAddress", remitToAddressDataField);
            DataField<SmartDate> invoicePostingDateDataField = new DataField<SmartDate>(ReadProperty(InvoicePostingDateProperty));
            OriginalValues.Add("InvoicePostingDate", invoicePostingDateDataField);
            DataField<int> useAddressDataField = new DataField<int>(ReadProperty(UseAddressProperty));
            OriginalValues.Add("UseAddress", useAddressDataField);

        }
        #endregion Business Rules
        #endregion Business Methods


        #region RecordLock
        /// <summary>
        /// RecordLock - This property holds the record lock object for this instance.
        /// </summary>
        public RecordLockEntity RecordLock
        {
            // Returns whatever the last LoadProperty stored, so it stays unset until AquireLock or
            // ReadLock has run on this instance.
            get { return GetProperty(RecordLockProperty); }
        }
        /// <summary>
        /// AquireLock - Locks, or creates a lock if it does not already exist, for this instance.
        /// </summary>
        public void AquireLock()
        {
            // Both branches lock under MainEngagementId, because when the IDs are equal the first
            // branch passes that same Guid. The lock name always comes from EngagementID, so a
            // child engagement's name is recorded against the main engagement's lock.
            if (EngagementID.Id == MainEngagementId)
            {
                LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("ENI", EngagementID.Id, EngagementID.Name));
            }
            else
            {
                LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("ENI", MainEngagementId, EngagementID.Name));
            }
        }
        /// <summary>
        /// AquireLock - Locks, or creates a lock if it does not already exist, for the provided EngagementId.
        /// </summary>
        /// <param name="engagementId">The unposted parent engagementId to localize, or the same engagementId to unlocalize</param>
        /// <param name="engagementName">The name of the engagement being updated</param>
        public static void AquireLock(Guid engagementId, string engagementName)
        {
            // Only the given ID is locked, and the result is not attached to any entity. An
            // instance's RecordLock stays as it was until that instance calls ReadLock.
            var lockInfo = RecordLockEntity.LockRecord("ENI", engagementId, engagementName);
        }

        /// <summary>
        /// ReadLock - Gets the record lock and loads it into the RecordLock property.
        /// </summary>
        public void ReadLock()
        {
            // This reads by MainEngagementId, the same key that AquireLock and ReleaseLock use.
            LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("ENI", MainEngagementId));
        }
        /// <summary>
        /// ReleaseLock - Releases the lock, if it exists to the current logged in user.
        /// </summary>
        public void ReleaseLock()
        {
            // As in AquireLock, both branches release the lock keyed by MainEngagementId, passing
            // an empty name and false.
            if (EngagementID.Id == MainEngagementId)
            {
                RecordLockEntity.UnLockRecord("ENI", EngagementID.Id, "", false);
            }
            else
            {
                RecordLockEntity.UnLockRecord("ENI", MainEngagementId, "", false);
            }
            // Reloading afterwards makes RecordLock show the stored state after the release rather
            // than the lock held before it.
            ReadLock();
        }
        /// <summary>
        /// ReleaseLock - Releases the lock, if it exists to the current logged in user.
        /// </summary>
        /// <param name="EngagementId">The unposted parent engagementId to unlocalize, or the same engagementId to unlocalize</param>
        public static void ReleaseLock(Guid EngagementId)
        {
            // Unlike the instance ReleaseLock, this uses the given ID as it is and leaves every
            // entity's RecordLock unchanged.
            RecordLockEntity.UnLockRecord("ENI", EngagementId, "", false);
        }
        #endregion


        }
    }
