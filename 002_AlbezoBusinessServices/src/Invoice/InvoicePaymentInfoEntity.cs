/*
 * Loads one non-deleted invoice with its engagement name and keeps its payment status in step with
 * its payments, as a CSLA editable business object. GetInvoicePaymentInfo runs DataPortal_Fetch,
 * which reads a single joined row into the properties through Fetch. On save, DataPortal_Update
 * works in one SQL transaction and runs these steps in order: it works out Status and Paid from
 * the totals and the payment list, writes them to the invoice row, adds a history row, and saves
 * the child payment list. The record-lock members lock and unlock the invoice's engagement rather
 * than the invoice itself.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

using Csla;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Locking;


namespace Albezo.BusinessServices.Invoice
{
    [Serializable]
    public class InvoicePaymentInfoEntity : CPBusinessBase<InvoicePaymentInfoEntity>, IRecordLock
    {
        /// <summary>
        /// The Guid keys and InvoiceCurrency have getters only, so they are set only when Fetch
        /// loads them; updateInvoiceStatus and addInvoiceHistory read them back from here.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(p => p.CustomerId);
        public System.Guid CustomerId
        {
            get { return GetProperty<System.Guid>(CustomerIdProperty); }
        }
        public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(p => p.EngagementId);
        public System.Guid EngagementId
        {
            get { return GetProperty<System.Guid>(EngagementIdProperty); }
        }
        public static readonly PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(p => p.BillingOfficeId);
        public System.Guid BillingOfficeId
        {
            get { return GetProperty<System.Guid>(BillingOfficeIdProperty); }
        }
        public static readonly PropertyInfo<System.Guid> InvoiceIdProperty = RegisterProperty<System.Guid>(p => p.InvoiceId);
        public System.Guid InvoiceId
        {
            get { return GetProperty<System.Guid>(InvoiceIdProperty); }
        }

        public static readonly PropertyInfo<System.String> DisplayInvoiceIdProperty = RegisterProperty<System.String>(p => p.DisplayInvoiceId);
        public System.String DisplayInvoiceId
        {
            get
            {
                return GetProperty<System.String>(DisplayInvoiceIdProperty);
            }
            set
            {
                SetProperty<System.String>(DisplayInvoiceIdProperty, value);
            }
        }

        public static readonly PropertyInfo<System.String> StatusProperty = RegisterProperty<System.String>(p => p.Status);
        public System.String Status
        {
            get
            {
                return GetProperty<System.String>(StatusProperty);
            }
            set
            {
                SetProperty<System.String>(StatusProperty, value);
            }
        }

        public static readonly PropertyInfo<System.String> InvoiceCurrencyProperty = RegisterProperty<System.String>(p => p.InvoiceCurrency);
        public System.String InvoiceCurrency
        {
            get { return GetProperty<System.String>(InvoiceCurrencyProperty); }
        }

        public static readonly PropertyInfo<System.Decimal> InvoiceTotalProperty = RegisterProperty<System.Decimal>(p => p.InvoiceTotal);
        public System.Decimal InvoiceTotal
        {
            get { return GetProperty<System.Decimal>(InvoiceTotalProperty); }
        }
        /// <summary>
        /// PaymentTotal is not read by the fetch query, so it keeps its default of zero until a
        /// caller assigns it, and setStatus uses whatever value it holds.
        /// </summary>
        public static readonly PropertyInfo<System.Decimal> PaymentTotalProperty = RegisterProperty<System.Decimal>(p => p.PaymentTotal);
        public System.Decimal PaymentTotal
        {
            get
            {
                return GetProperty<System.Decimal>(PaymentTotalProperty);
            }
            set
            {
                SetProperty<System.Decimal>(PaymentTotalProperty, value);
            }
        }

        /// <summary>
        /// StatusChangeDate and StatusChangedBy are also not fetched; the caller sets them before
        /// saving so that the invoice update and the history row get the same values.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StatusChangeDateProperty = RegisterProperty<SmartDate>(p => p.StatusChangeDate);
        public SmartDate StatusChangeDate
        {
            get { return GetProperty<SmartDate>(StatusChangeDateProperty); }
            set { SetProperty<SmartDate>(StatusChangeDateProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> StatusChangedByProperty = RegisterProperty<System.Guid>(p => p.StatusChangedBy);
        public System.Guid StatusChangedBy
        {
            get
            {
                return GetProperty<System.Guid>(StatusChangedByProperty);
            }
            set
            {
                SetProperty<System.Guid>(StatusChangedByProperty, value);
            }
        }

        public static readonly PropertyInfo<System.Boolean> PaidProperty = RegisterProperty<System.Boolean>(p => p.Paid);
        public System.Boolean Paid
        {
            get
            {
                return GetProperty<System.Boolean>(PaidProperty);
            }
            set
            {
                SetProperty<System.Boolean>(PaidProperty, value);
            }
        }

        public static readonly PropertyInfo<System.String> EngagementNameProperty = RegisterProperty<System.String>(p => p.EngagementName);
        public System.String EngagementName
        {
            get
            {
                return GetProperty<System.String>(EngagementNameProperty);
            }
            set
            {
                SetProperty<System.String>(EngagementNameProperty, value);
            }
        }

        /// <summary>
        /// The payment list is loaded lazily by invoice id on first access, not during Fetch.
        /// </summary>
        public static readonly PropertyInfo<PaymentInfoEntityList> PaymentInfosProperty = RegisterProperty<PaymentInfoEntityList>(c => c.PaymentInfos);
        public PaymentInfoEntityList PaymentInfos
        {
            get
            {
                // FieldExists is false until the first read, so the database is queried at most
                // once per object; OnPropertyChanged then tells bound listeners that the list has
                // appeared.
                if (!FieldManager.FieldExists(PaymentInfosProperty))
                {
                    LoadProperty(PaymentInfosProperty, PaymentInfoEntityList.GetList(ReadProperty(InvoiceIdProperty)));
                    OnPropertyChanged(PaymentInfosProperty);
                }

                return GetProperty<PaymentInfoEntityList>(PaymentInfosProperty);
            }
        }

        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
        }

        public InvoicePaymentInfoEntity()
        {
            // Turning off CSLA's IEditableObject support means data binding will not call
            // BeginEdit, CancelEdit or EndEdit on this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Throws RecordNotFoundException when no non-deleted invoice has this id, or when the
        /// inner join finds no matching engagement.
        /// </summary>
        public static InvoicePaymentInfoEntity GetInvoicePaymentInfo(System.Guid invoiceId)
        {
            return DataPortal.Fetch<InvoicePaymentInfoEntity>(new SingleCriteria<InvoicePaymentInfoEntity, System.Guid>(invoiceId));
        }

        private void DataPortal_Fetch(SingleCriteria<InvoicePaymentInfoEntity, System.Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT Invoice.InvoiceID, ");
            sb.Append("       Invoice.CustomerID, ");
            sb.Append("       Invoice.EngagementID, ");
            sb.Append("       Invoice.BillingOfficeID, ");
            sb.Append("       Invoice.DisplayInvoiceId, ");
            sb.Append("       Invoice.[Status], ");
            sb.Append("       Invoice.Paid, ");
            sb.Append("       Invoice.InvoiceCurrency, ");
            sb.Append("       Invoice.InvoiceTotal, ");
            sb.Append("       Engagement.Name AS EngagementName ");
            // The NOLOCK hints mean the read takes no shared locks and may see rows that other
            // transactions have not yet committed.
            sb.Append("FROM   Invoice Invoice WITH (NOLOCK) ");
            sb.Append("       INNER JOIN Engagement Engagement WITH (NOLOCK)  ");
            sb.Append("         ON Invoice.EngagementID = Engagement.EngagementId ");
            sb.Append("WHERE  Invoice.InvoiceID = @InvoiceId ");
            // Rows whose Deleted bit is set are left out, so a soft-deleted invoice counts as not
            // found.
            sb.Append("       AND Invoice.Deleted = 0x0 ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is read; InvoiceID is used as a single key, so at most
                    // one row is expected.
                    if (reader.Read())
                    {
                        Fetch(reader);
                    }
                    else
                    {
                        // Not found
                        throw new RecordNotFoundException();
                    }
                }
            }
        }


        /// <summary>
        /// Column names must match the aliases in the SELECT, for example "EngagementName" for
        /// Engagement.Name. LoadProperty sets values without running rules or marking the object
        /// dirty.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(InvoiceIdProperty, reader.GetGuid("InvoiceID"));
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerID"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementID"));
            LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeID"));
            LoadProperty(StatusProperty, reader.GetString("Status"));
            LoadProperty(InvoiceCurrencyProperty, reader.GetString("InvoiceCurrency"));
            LoadProperty(InvoiceTotalProperty, reader.GetDecimal("InvoiceTotal"));
            LoadProperty(PaidProperty, reader.GetBoolean("Paid"));
            LoadProperty(DisplayInvoiceIdProperty, reader.GetString("DisplayInvoiceId"));
            LoadProperty(EngagementNameProperty, reader.GetString("EngagementName"));
        }

        /// <summary>
        /// No invoice row is inserted here; only the child objects are saved, using the transaction
        /// passed to their data methods.
        /// </summary>
        protected override void DataPortal_Insert()
        {

            using (SqlConnection cn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                cn.Open();
                SqlTransaction tx = cn.BeginTransaction();
                try
                {
                    // The transaction is handed to the children so that their writes commit or
                    // roll back together with this object's writes.
                    FieldManager.UpdateChildren(tx, this);
                    tx.Commit();

                }
                catch (Exception)
                {
                    // Rolling back undoes every write made so far in the transaction; the rethrow
                    // keeps the original exception for the caller.
                    tx.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// The order matters. setStatus must run first because both SQL writes read Status and Paid
        /// from the properties, and the history row records the status that was just written to the
        /// invoice.
        /// </summary>
        protected override void DataPortal_Update()
        {

            using (SqlConnection cn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                cn.Open();

                SqlTransaction tx = cn.BeginTransaction();
                try
                {
                    // setStatus may read PaymentInfos, which loads the list from the database if
                    // it has not been loaded yet.
                    setStatus();
                    updateInvoiceStatus(tx);

                    addInvoiceHistory(tx);
                    FieldManager.UpdateChildren(tx, this);

                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// The remaining amount decides the status. For example, a total of 100 with 40 paid leaves
        /// 60, so the status becomes "PP" while payments exist. A total of 100 with 100 paid leaves
        /// 0, so the status becomes "P" and Paid is true.
        /// </summary>
        private void setStatus()
        {
            decimal totalRemaining = this.InvoiceTotal - this.PaymentTotal;
            // For a negative total the sign of the remainder is flipped, so overpayment is
            // measured in the other direction. For example, a total of -100 with -40 paid gives
            // -60, which flips to 60, so the invoice is not paid. A total of -100 with -100 paid
            // gives 0, so it is paid.
            if (this.InvoiceTotal < 0)
                totalRemaining = -1 * totalRemaining;

            if (totalRemaining <= 0)
            {
                this.Status = "P";
                this.Paid = true;
            }
            else
            {
                // Zero payments with money still owing means every payment was removed, so the
                // status returns to an earlier non-payment state instead of "PP".
                if (this.PaymentInfos.Count == 0)
                    this.Status = getPreviousStatus(); //We just deleted all payments, so set the status the invoice had before it was paid partially
                else
                    this.Status = "PP";
                this.Paid = false;
            }
        }

        /// <summary>
        /// Returns the status of the newest history row whose status is "C" or "S", or "C" when the
        /// invoice has no such row.
        /// </summary>
        private string getPreviousStatus()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            CPSafeDataReader reader = null;
            sb.Append("SELECT   Status ");
            sb.Append("FROM     InvoiceHistory WITH (NOLOCK) ");
            sb.Append("WHERE    InvoiceId = @InvoiceId AND Status IN ('C','S') ");
            sb.Append("ORDER BY StatusChangedDate DESC ");

            // The command has no connection or transaction attached, so the database object runs
            // it on a connection it manages, separate from the update's transaction.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, this.InvoiceId);
                // The reader is created inside the command's using block but disposed by the
                // following using block, so it stays open after the command object is disposed.
                reader = new CPSafeDataReader(db.ExecuteReader(cmd));
            }
            using (reader)
            {
                if (reader.Read())
                {
                    return reader.GetString("Status");
                }
                else
                {
                    return "C";
                }
            }
        }

        /// <summary>
        /// Each save adds a new history row with a fresh Guid key, so repeated saves build up a
        /// record of each status change instead of overwriting it.
        /// </summary>
        private void addInvoiceHistory(SqlTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("INSERT INTO  [InvoiceHistory] (");
            sb.Append("             CustomerID ");
            sb.Append("            ,EngagementID ");
            sb.Append("            ,BillingOfficeID ");
            sb.Append("            ,InvoiceID ");
            sb.Append("            ,InvoiceHistoryID ");
            sb.Append("            ,Status ");
            sb.Append("            ,StatusChangedDate ");
            sb.Append("            ,StatusChangedBy ");
            sb.Append("            ,StatusChangeReason ");
            sb.Append(") VALUES (");
            sb.Append("             @CustomerID ");
            sb.Append("            ,@EngagementID ");
            sb.Append("            ,@BillingOfficeID ");
            sb.Append("            ,@InvoiceID ");
            sb.Append("            ,@InvoiceHistoryID ");
            sb.Append("            ,@Status ");
            sb.Append("            ,@StatusChangedDate ");
            sb.Append("            ,@StatusChangedBy ");
            sb.Append("            ,@StatusChangeReason ");
            sb.Append(")");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // The command is attached to the transaction's connection and the transaction
                // itself, so the insert takes part in the same commit or rollback as the invoice
                // update.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@EngagementID", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIdProperty));
                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIdProperty));
                db.AddInParameter(cmd, "@InvoiceHistoryID", DbType.Guid, Guid.NewGuid());
                db.AddInParameter(cmd, "@Status", DbType.String, ReadProperty(StatusProperty));
                // DBValue turns an empty SmartDate into a database null, so an unset change date
                // is stored as NULL instead of a minimum date.
                db.AddInParameter(cmd, "@StatusChangedDate", DbType.DateTime, ReadProperty(StatusChangeDateProperty).DBValue);
                db.AddInParameter(cmd, "@StatusChangedBy", DbType.Guid, ReadProperty(StatusChangedByProperty));
                // The change reason is always written as an empty string here.
                db.AddInParameter(cmd, "@StatusChangeReason", DbType.String, string.Empty);

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Writes back only the status fields and Paid; other invoice columns are left as they are.
        /// </summary>
        private void updateInvoiceStatus(SqlTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("UPDATE  [Invoice] ");
            sb.Append("SET     Status = @Status ");
            sb.Append("       ,StatusChangeDate = @StatusChangeDate ");
            sb.Append("       ,StatusChangedBy = @StatusChangedBy ");
            sb.Append("       ,Paid = @Paid ");
            sb.Append("WHERE   InvoiceID = @InvoiceID ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@Status", DbType.String, ReadProperty(StatusProperty));
                db.AddInParameter(cmd, "@StatusChangeDate", DbType.DateTime, ReadProperty(StatusChangeDateProperty).DBValue);
                db.AddInParameter(cmd, "@StatusChangedBy", DbType.Guid, ReadProperty(StatusChangedByProperty));
                db.AddInParameter(cmd, "@Paid", DbType.Boolean, ReadProperty(PaidProperty));

                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, ReadProperty(InvoiceIdProperty));

                cmd.ExecuteNonQuery();
            }
        }



        /// <summary>
        /// The lock state is loaded only through the lock methods below, not through Fetch.
        /// </summary>
        public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);
        public RecordLockEntity RecordLock
        {
            get { return GetProperty(RecordLockProperty); }
        }

        /// <summary>
        /// Locks under the type code "ENI", keyed by EngagementId and described by the engagement
        /// name, so the lock applies to the engagement as a whole. Both EngagementId and
        /// EngagementName must already be fetched.
        /// </summary>
        public void AquireLock()
        {
            LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.LockRecord("ENI", this.EngagementId, this.EngagementName));
        }

        /// <summary>
        /// The static overloads lock and unlock by id without loading the lock state into any
        /// instance.
        /// </summary>
        public static void AquireLock(Guid itemId, string itemDescription)
        {
            RecordLockEntity.LockRecord("ENI", itemId, itemDescription);
        }

        /// <summary>
        /// After unlocking, ReadLock reloads RecordLock so that the property shows the lock state
        /// now stored, not the lock this object held.
        /// </summary>
        public void ReleaseLock()
        {
            RecordLockEntity.UnLockRecord("ENI", this.EngagementId, "", false);
            ReadLock();
        }

        public static void ReleaseLock(Guid itemId)
        {
            RecordLockEntity.UnLockRecord("ENI", itemId, "", false);
        }

        /// <summary>
        /// Replaces RecordLock with the current lock record for this engagement under the "ENI"
        /// code.
        /// </summary>
        public void ReadLock()
        {
            LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.GetRecordLock("ENI", EngagementId));
        }
    }
}
