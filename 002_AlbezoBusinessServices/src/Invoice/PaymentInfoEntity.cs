/*
 * Represents one payment-info row as a CSLA child business object, with registered properties,
 * rules built from page metadata, and data access against the PaymentInfo table. An instance comes
 * from Child_Create, which assigns a new id, or from Child_Fetch, which reads the current reader
 * row. Both paths then check the business rules. Child_Insert, Child_Update and Child_DeleteSelf
 * run SQL text on the connection of the transaction they are given. They take the customer,
 * engagement, billing office and invoice ids from the owning InvoicePaymentInfoEntity, not from
 * this object. Before each write, the logged-in user id from the global context is stamped into
 * the audit fields. Delete only sets the Deleted flag.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Invoice
{
    [Serializable()]
    public class PaymentInfoEntity : CPBusinessBase<PaymentInfoEntity>
    {
        /// <summary>
        /// Key used in the WHERE clause of update and soft delete; Child_Create gives it a new Guid
        /// and Fetch loads it from the row.
        /// </summary>
        public static readonly PropertyInfo<Guid> PaymentInfoIDProperty = RegisterProperty<Guid>(p => p.PaymentInfoID);
        public Guid PaymentInfoID
        {
            get { return GetProperty(PaymentInfoIDProperty); }
            set { SetProperty(PaymentInfoIDProperty, value); }
        }

        /// <summary>
        /// Sent to the database as AnsiString; AddRules limits it to 3 characters, but only when
        /// page content was loaded.
        /// </summary>
        public static readonly PropertyInfo<string> PaymentCurrencyProperty = RegisterProperty<string>(p => p.PaymentCurrency);
        public string PaymentCurrency
        {
            get { return GetProperty(PaymentCurrencyProperty); }
            set { SetProperty(PaymentCurrencyProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> PaymentAmountProperty = RegisterProperty<decimal?>(p => p.PaymentAmount);
        public decimal? PaymentAmount
        {
            get { return GetProperty(PaymentAmountProperty); }
            set { SetProperty(PaymentAmountProperty, value); }
        }

        /// <summary>
        /// Written through DBValue, so an empty SmartDate reaches the PaymentDate column as a
        /// database null.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PaymentDateProperty = RegisterProperty<SmartDate>(p => p.PaymentDate);
        public SmartDate PaymentDate
        {
            get { return GetProperty(PaymentDateProperty); }
            set { SetProperty(PaymentDateProperty, value); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
        /// <summary>
        /// Both insert and update write this value into the PaymentExchangeRate column. Fetch reads
        /// it from a column named ExchangeRateId, so the fetching query must supply that name.
        /// </summary>
        public static readonly PropertyInfo<Guid?> ExchangeRateIdProperty = RegisterProperty<Guid?>(p => p.ExchangeRateId);
        public Guid? ExchangeRateId
        {
            get { return GetProperty(ExchangeRateIdProperty); }
            set { SetProperty(ExchangeRateIdProperty, value); }
        }

        /// <summary>
        /// Loaded by Fetch only; none of the save methods here writes it.
        /// </summary>
        public static readonly PropertyInfo<decimal?> ExchangeRateProperty = RegisterProperty<decimal?>(p => p.ExchangeRate);
        public decimal? ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }

        /// <summary>
        /// Overwritten with the logged-in user on insert, whatever value it held before.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        /// <summary>
        /// CreatedOn and UpdatedOn are never sent as parameters; the database sets them with
        /// GetDate(), so the in-memory values stay as last fetched.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// Insert writes this value. Child_DeleteSelf sets the column to 1 in the database but
        /// leaves this property unchanged.
        /// </summary>
        public static readonly PropertyInfo<Boolean> DeletedProperty = RegisterProperty<Boolean>(p => p.Deleted);
        public Boolean Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Sets error codes, field labels for the required fields, and constraints for the textboxes found on the webpage view
        /// of this object
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are registered first; the rules added below are appended to them.
            base.AddBusinessRules();

            // PageContext as outlined by the InterfaceId column of the MetaData table
            // V2 - Financial
            MobileList<string> pageContexts = new MobileList<string> { "99999", "99998" };

            // The loader command runs here, during rule registration, and its PageContent and
            // MetaData results are handed straight to AddRules.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(pageContexts, "");
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(CommonServices.BO.Globalization.PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // With no page content, no rules are added, so the id-required and currency-length
            // checks are skipped. The metaData argument is not used here.
            if (pc != null)
            {
                // The label comes from the X-PaymentInfoID page-content key; the code and number
                // that follow are passed to the rule as they stand.
                BusinessRules.AddRule(new GuidRequiredRule(PaymentInfoIDProperty, pc.GetPageContentValue("X-PaymentInfoID"), "60055", -9));
                BusinessRules.AddRule(new StringMaxLengthRule(PaymentCurrencyProperty, pc.GetPageContentValue("X-PaymentCurrency"), 3));
            }
        }

        /// <summary>
        /// With IEditableObject disabled, data binding's BeginEdit, CancelEdit and EndEdit calls do
        /// not take or restore snapshots of this object.
        /// </summary>
        public PaymentInfoEntity()
        {
            // Prevent modifications
            DisableIEditableObject = true;
        }

        /// <summary>
        /// The caller owns the reader and its position. FetchChild routes to
        /// Child_Fetch(CPSafeDataReader), which maps only the current row.
        /// </summary>
        internal static PaymentInfoEntity GetItem(CPSafeDataReader reader)
        {

            return DataPortal.FetchChild<PaymentInfoEntity>(reader);
        }
        /// <summary>
        /// Empty; Child_Create and Child_Fetch both call it after InitializeIdentityFields.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// The criteria carries the owning InvoicePaymentInfoEntity, but it is not read here; only
        /// a fresh id is assigned.
        /// </summary>
        protected void Child_Create(SingleCriteria<PaymentInfoEntity, InvoicePaymentInfoEntity> criteria)
        {
            InitializeIdentityFields();

            InitializeLists();

            // LoadProperty sets the value without raising rule checks. The explicit CheckRules
            // below then evaluates all rules once.
            LoadProperty(PaymentInfoIDProperty, Guid.NewGuid());

            // Other properties are still unset at this point; for example PaymentCurrency is null,
            // which passes a max-length check.
            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();

            InitializeLists();

            Fetch(reader);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps the current row by column name. The row must supply every column named here,
        /// including the name and alternate-name columns for both identity fields.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(PaymentInfoIDProperty, reader.GetGuid("PaymentInfoID"));
            LoadProperty(PaymentCurrencyProperty, reader.GetString("PaymentCurrency"));
            LoadProperty(PaymentAmountProperty, reader.GetNullableDecimal("PaymentAmount"));
            LoadProperty(PaymentDateProperty, reader.GetSmartDate("PaymentDate"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(ExchangeRateIdProperty, reader.GetNullableGuid("ExchangeRateId"));
            LoadProperty(ExchangeRateProperty, reader.GetNullableDecimal("ExchangeRate"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
        }

        /// <summary>
        /// The caller supplies an open transaction and the owning entity, whose ids fill the
        /// foreign-key columns.
        /// </summary>
        protected void Child_Insert(DbTransaction tx, InvoicePaymentInfoEntity invoicePaymentInfo)
        {
            // GlobalContext must hold "LoggedInUser" as a Guid string. A missing entry throws
            // NullReferenceException on ToString, and a malformed one throws FormatException.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))); 
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // The Database object is used only to build the command and its parameters; the
            // connection comes from the transaction below.
            Database db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append(@"INSERT INTO  [PaymentInfo] (");
            sql.Append(@"             CustomerID ");
            sql.Append(@"            ,EngagementID ");
            sql.Append(@"            ,BillingOfficeID ");
            sql.Append(@"            ,InvoiceID ");
            sql.Append(@"            ,PaymentInfoID ");
            sql.Append(@"            ,PaymentCurrency ");
            sql.Append(@"            ,PaymentAmount ");
            sql.Append(@"            ,PaymentDate ");
            sql.Append(@"            ,PaymentExchangeRate ");
            sql.Append(@"            ,CreatedBy ");
            sql.Append(@"            ,CreatedOn ");
            sql.Append(@"            ,UpdatedBy ");
            sql.Append(@"            ,UpdatedOn ");
            sql.Append(@"            ,Deleted ");
            sql.Append(@"            ,Description ");
            sql.Append(@") VALUES (");
            sql.Append(@"             @CustomerID ");
            sql.Append(@"            ,@EngagementID ");
            sql.Append(@"            ,@BillingOfficeID ");
            sql.Append(@"            ,@InvoiceID ");
            sql.Append(@"            ,@PaymentInfoID ");
            sql.Append(@"            ,@PaymentCurrency ");
            sql.Append(@"            ,@PaymentAmount ");
            sql.Append(@"            ,@PaymentDate ");
            sql.Append(@"            ,@ExchangeRateId ");
            sql.Append(@"            ,@CreatedBy ");
            // CreatedOn and UpdatedOn both take server time from the same statement.
            sql.Append(@"            ,GetDate() ");
            sql.Append(@"            ,@UpdatedBy ");
            sql.Append(@"            ,GetDate() ");
            sql.Append(@"            ,@Deleted ");
            sql.Append(@"            ,@Description ");
            sql.Append(@")");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // Both the connection and the transaction must be set so the insert joins the
                // caller's transaction and commits or rolls back with it.
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;
                db.AddInParameter(dbCommand, "@CustomerID", System.Data.DbType.Guid, invoicePaymentInfo.CustomerId);
                db.AddInParameter(dbCommand, "@EngagementID", System.Data.DbType.Guid, invoicePaymentInfo.EngagementId);
                db.AddInParameter(dbCommand, "@BillingOfficeID", System.Data.DbType.Guid, invoicePaymentInfo.BillingOfficeId);
                db.AddInParameter(dbCommand, "@InvoiceID", System.Data.DbType.Guid, invoicePaymentInfo.InvoiceId);
                db.AddInParameter(dbCommand, "@PaymentInfoID", System.Data.DbType.Guid, ReadProperty(PaymentInfoIDProperty));
                db.AddInParameter(dbCommand, "@PaymentCurrency", System.Data.DbType.AnsiString, ReadProperty(PaymentCurrencyProperty));
                db.AddInParameter(dbCommand, "@PaymentAmount", System.Data.DbType.Decimal, ReadProperty(PaymentAmountProperty));
                // DBValue turns an empty date into a database null instead of a minimum date.
                db.AddInParameter(dbCommand, "@PaymentDate", System.Data.DbType.DateTime, ReadProperty(PaymentDateProperty).DBValue);
                db.AddInParameter(dbCommand, "@ExchangeRateId", System.Data.DbType.Guid, ReadProperty(ExchangeRateIdProperty));
                db.AddInParameter(dbCommand, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(dbCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(dbCommand, "@Deleted", System.Data.DbType.Boolean, ReadProperty(DeletedProperty));
                db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                dbCommand.ExecuteNonQuery();
            }

            // Passes the same transaction on to any child objects held in the field manager.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// CreatedBy, CreatedOn and Deleted are not in the SET list, so an update keeps their
        /// stored values. The foreign-key columns are rewritten from the owning entity each time.
        /// </summary>
        protected void Child_Update(DbTransaction tx, InvoicePaymentInfoEntity invoicePaymentInfo)
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Database db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append(@"UPDATE  [PaymentInfo] ");
            sql.Append(@"SET     CustomerID = @CustomerID ");
            sql.Append(@"       ,EngagementID = @EngagementID ");
            sql.Append(@"       ,BillingOfficeID = @BillingOfficeID ");
            sql.Append(@"       ,InvoiceID = @InvoiceID ");
            sql.Append(@"       ,PaymentCurrency = @PaymentCurrency ");
            sql.Append(@"       ,PaymentAmount = @PaymentAmount ");
            sql.Append(@"       ,PaymentDate = @PaymentDate ");
            sql.Append(@"       ,Description = @Description ");
            sql.Append(@"       ,PaymentExchangeRate = @ExchangeRateId ");
            sql.Append(@"       ,UpdatedBy = @UpdatedBy ");
            sql.Append(@"       ,UpdatedOn = GetDate() ");
            // The affected-row count is ignored, so an id that matches no row raises no error.
            sql.Append(@"WHERE   PaymentInfoID = @PaymentInfoID ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;
                db.AddInParameter(dbCommand, "@CustomerID", System.Data.DbType.Guid, invoicePaymentInfo.CustomerId);
                db.AddInParameter(dbCommand, "@EngagementID", System.Data.DbType.Guid, invoicePaymentInfo.EngagementId);
                db.AddInParameter(dbCommand, "@BillingOfficeID", System.Data.DbType.Guid, invoicePaymentInfo.BillingOfficeId);
                db.AddInParameter(dbCommand, "@InvoiceID", System.Data.DbType.Guid, invoicePaymentInfo.InvoiceId);
                db.AddInParameter(dbCommand, "@PaymentInfoID", System.Data.DbType.Guid, ReadProperty(PaymentInfoIDProperty));
                db.AddInParameter(dbCommand, "@PaymentCurrency", System.Data.DbType.AnsiString, ReadProperty(PaymentCurrencyProperty));
                db.AddInParameter(dbCommand, "@PaymentAmount", System.Data.DbType.Decimal, ReadProperty(PaymentAmountProperty));
                db.AddInParameter(dbCommand, "@PaymentDate", System.Data.DbType.DateTime, ReadProperty(PaymentDateProperty).DBValue);
                db.AddInParameter(dbCommand, "@Description", System.Data.DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(dbCommand, "@ExchangeRateId", System.Data.DbType.Guid, ReadProperty(ExchangeRateIdProperty));
                db.AddInParameter(dbCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                dbCommand.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Marks the row deleted instead of removing it. Only UpdatedBy and UpdatedOn change
        /// besides the flag, and UpdateChildren is not called here.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


            Database db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append(@"UPDATE  [PaymentInfo] ");
            // The binary literal 0x1 is stored as 1 in the Deleted column.
            sql.Append(@"SET     Deleted = 0x1 ");
            sql.Append(@"       ,UpdatedBy = @UpdatedBy ");
            sql.Append(@"       ,UpdatedOn = GetDate() ");
            sql.Append(@"WHERE   PaymentInfoID = @PaymentInfoID ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;
                db.AddInParameter(dbCommand, "@PaymentInfoID", System.Data.DbType.Guid, ReadProperty(PaymentInfoIDProperty));
                db.AddInParameter(dbCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                dbCommand.ExecuteNonQuery();
            }
        }
    }
}
