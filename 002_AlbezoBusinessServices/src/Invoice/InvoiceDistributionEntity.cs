/*
 * Represents one distribution line of an invoice as a CSLA child object, holding its id, owning
 * invoice id, GLAId, currency, amount and tax flag. The parent list creates it through
 * Child_Create or loads it row by row through GetItem, which the data portal routes to Child_Fetch
 * and then Fetch. Both paths run the business rules after the properties are loaded. When the
 * parent saves, the data portal calls Child_Insert, Child_Update or Child_DeleteSelf with the
 * parent's open transaction, and each builds a parameterised SQL command against the
 * InvoiceDistribution table and enlists it in that transaction.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Runtime;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Core;
using Csla.Serialization;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// InvoiceDistributionEntity - An invoice distribution object item
    /// </summary>
    [Serializable()]
    public class InvoiceDistributionEntity : CPBusinessBase<InvoiceDistributionEntity>
    {
        #region "Business Methods"

        /// <summary>
        /// Each property is registered once per type and its getter and setter go through CSLA's
        /// field manager. SetProperty marks the object dirty and reruns the rules for that
        /// property, while the data-portal methods below use LoadProperty to set values with
        /// neither effect.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> InvoiceDistributionIdProperty = RegisterProperty<System.Guid>(p => p.InvoiceDistributionId);
        /// <summary>
        /// Get and set the Id of this Invoice Distribution
        /// </summary>
        public System.Guid InvoiceDistributionId
        {
            get { return GetProperty(InvoiceDistributionIdProperty); }
            set { SetProperty(InvoiceDistributionIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> InvoiceIdProperty = RegisterProperty<System.Guid>(p => p.InvoiceId);
        /// <summary>
        /// Get and set the Id of the Invoice
        /// </summary>
        public System.Guid InvoiceId
        {
            get { return GetProperty(InvoiceIdProperty); }
            set { SetProperty(InvoiceIdProperty, value); }
        }

        /// <summary>
        /// Wrapped in IdentityField so the id travels with a description: Fetch fills it from the
        /// GLAId and Description columns, and the save methods write only its DBValue.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> GLAIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(p => p.GLAId);
        /// <summary>
        /// Get and set the GLAId of this distribution
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> GLAId
        {
            get { return GetProperty(GLAIdProperty); }
            set { SetProperty(GLAIdProperty, value); }
        }

        /// <summary>
        /// Limited to three characters by the rule added in AddRules; new items copy it from the
        /// parent invoice's currency in Child_Create.
        /// </summary>
        public static readonly PropertyInfo<System.String> CurrencyProperty = RegisterProperty<System.String>(p => p.Currency);
        /// <summary>
        /// Get and set the Currency
        /// </summary>
        public System.String Currency
        {
            get { return GetProperty(CurrencyProperty); }
            set { SetProperty(CurrencyProperty, value); }
        }

        /// <summary>
        /// Nullable, so a distribution can exist with no amount; Fetch reads it from the DistAmount
        /// column.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<System.Decimal>> AmountProperty = RegisterProperty<System.Nullable<System.Decimal>>(p => p.Amount);
        /// <summary>
        /// Get and set the distribution amount
        /// </summary>
        public System.Nullable<System.Decimal> Amount
        {
            get { return GetProperty(AmountProperty); }
            set { SetProperty(AmountProperty, value); }
        }

        /// <summary>
        /// Stored in the TaxDist column; the list's SELECT sorts on it first, so tax and non-tax
        /// lines come out grouped.
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> TaxDistProperty = RegisterProperty<System.Boolean>(p => p.TaxDist);
        /// <summary>
        /// Is this a Tax distribution?
        /// </summary>
        public System.Boolean TaxDist
        {
            get { return GetProperty(TaxDistProperty); }
            set { SetProperty(TaxDistProperty, value); }
        }
        #endregion

        /// <summary>
        /// Loads page content and metadata for two page numbers through a command object and hands
        /// both to AddRules, which uses the page content for the rule message texts. The base rules
        /// are added first so they stay in place alongside these.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<System.String> pageNos = new MobileList<string>();
            pageNos.Add("99999");
            pageNos.Add("99998");
            BusinessRulesLoaderCommand businessRules = BusinessRulesLoaderCommand.Execute(pageNos, String.Empty);
            this.AddRules(businessRules.PageContent, businessRules.MetaData);
        }
        /// <summary>
        /// Adds rules only when page content came back, so if pc is null the entity gets no id or
        /// currency rules at all. Both ids get a GuidRequiredRule with the same code, and Currency
        /// is capped at 3 characters, so "EUR" passes while "EURO" breaks the rule.
        /// </summary>
        private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc,
                              Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (pc != null)
            {
                BusinessRules.AddRule(new GuidRequiredRule(InvoiceDistributionIdProperty, pc.GetPageContentValue("X-InvoiceDistributionId"), "60055"));
                BusinessRules.AddRule(new GuidRequiredRule(InvoiceIdProperty, pc.GetPageContentValue("X-InvoiceId"), "60055"));
                BusinessRules.AddRule(new StringMaxLengthRule(CurrencyProperty, pc.GetPageContentValue("X-Currency"), 3));
            }
        }

        /// <summary>
        /// Constructs a InvoiceDistributionEntity details object
        /// </summary>
        public InvoiceDistributionEntity()
        {
           // Turns off CSLA's IEditableObject support, so BeginEdit and CancelEdit calls from data
           // binding do not snapshot or roll back this item.
           this.DisableIEditableObject = true;
        }

        #region "DataPortal"

        /// <summary>
        /// Loads the <see cref="InvoiceDistributionEntity">item</see> from the current row of the reader.
        /// </summary>
        /// <param name="reader">Data reader</param>
        internal static InvoiceDistributionEntity GetItem(CPSafeDataReader reader)
        {
            // The data portal creates the object and calls Child_Fetch with this reader; the
            // reader must already be positioned on a row, as the list's loops ensure with
            // reader.Read().
            return DataPortal.FetchChild<InvoiceDistributionEntity>(reader);
        }

        /// <summary>
        /// Initialise lists in the scope of this class only
        /// </summary>
        protected void InitializeLists()
        {

        }

        /// <summary>
        /// Data portal will call this method when creating a new
        /// InvoiceDistributionEntity object.
        /// </summary>
        protected void Child_Create(SingleCriteria<InvoiceDistributionEntity, InvoiceEntity> criteria)
        {
            // Identity fields and lists are set up before any property is loaded, and rules run
            // last so they see the final values.
            InitializeIdentityFields();
            InitializeLists();

            // A fresh Guid is assigned here, so the Id is known in memory before Child_Insert
            // writes it to the table.
            LoadProperty(InvoiceDistributionIdProperty, Guid.NewGuid());
            // criteria.Value is the parent invoice passed by the list's NewItem; its id becomes
            // this item's InvoiceId.
            LoadProperty(InvoiceIdProperty, criteria.Value.InvoiceID);
            // The currency is stored as the string form of the invoice currency's DBValue, which
            // the three-character rule then checks.
            LoadProperty(CurrencyProperty, criteria.Value.InvoiceCurrency.DBValue.ToString());

            // Runs every rule now, since LoadProperty above does not trigger them, so broken rules
            // show in the object's validity straight after creation.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Data portal will call this method when loading an existing <see cref="InvoiceDistributionEntity">item</see>
        /// </summary>
        /// <param name="reader">The SafeDataReader</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Rules run after loading, so a row that breaks them, such as one with a currency
            // longer than 3 characters, is still loaded but marked invalid.
            Fetch(reader);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Reads one row by column name, so any query that feeds it must return Id, InvoiceId,
        /// GLAId, Description, Currency, DistAmount and TaxDist, as the list's SELECT does.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(InvoiceDistributionIdProperty, reader.GetGuid("Id"));
            LoadProperty(InvoiceIdProperty, reader.GetGuid("InvoiceId"));
            // Combines the nullable GLAId column and the Description column into one
            // IdentityField.
            LoadProperty(GLAIdProperty, reader.GetNullableIdentityField("GLAId", "Description"));
            LoadProperty(CurrencyProperty, reader.GetString("Currency"));
            LoadProperty(AmountProperty, reader.GetNullableDecimal("DistAmount")); // amount requires aliase as this also a db column of the calling stored procedure
            LoadProperty(TaxDistProperty, reader.GetBoolean("TaxDist"));
           
        }

        /// <summary>
        /// Inserts a new <see cref="InvoiceDistributionEntity">item</see>
        /// </summary>
        /// <param name="tx">Transaction</param>
        protected void Child_Insert(DbTransaction tx)
        {
            SqlDatabase qdb = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("INSERT INTO  [InvoiceDistribution] (");
            sb.Append("             Id ");
            sb.Append("            ,InvoiceId ");
            sb.Append("            ,GLAId ");
            sb.Append("            ,Currency ");
            sb.Append("            ,Amount ");
            sb.Append("            ,TaxDist ");
            sb.Append(") VALUES (");
            sb.Append("             @InvoiceDistributionId ");
            sb.Append("            ,@InvoiceId ");
            sb.Append("            ,@GLAId ");
            sb.Append("            ,@Currency ");
            sb.Append("            ,@Amount ");
            sb.Append("            ,@TaxDist ");
            sb.Append(")");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(qdb, sb.ToString()))
            {
                // The command runs on the connection of the transaction passed in by the parent's
                // save, not one of its own, so this insert commits or rolls back with the rest of
                // the invoice.
                command.Connection = tx.Connection;
                command.Transaction = tx;
                qdb.AddInParameter(command, "@InvoiceDistributionId", DbType.Guid, ReadProperty(InvoiceDistributionIdProperty));
                qdb.AddInParameter(command, "@InvoiceId", DbType.Guid, ReadProperty(InvoiceIdProperty));
                // Only the DBValue of the IdentityField is sent; the description is not stored in
                // this table.
                qdb.AddInParameter(command, "@GLAId", DbType.Guid, ReadProperty(GLAIdProperty).DBValue);
                qdb.AddInParameter(command, "@Currency", DbType.AnsiString, ReadProperty(CurrencyProperty));
                qdb.AddInParameter(command, "@Amount", DbType.Decimal, ReadProperty(AmountProperty));
                qdb.AddInParameter(command, "@TaxDist", DbType.Boolean, ReadProperty(TaxDistProperty));
                command.ExecuteNonQuery();
            }

            // Lets any child objects held in the field manager save in the same transaction once
            // this row exists.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates an existing <see cref="InvoiceDistributionEntity">item</see>
        /// </summary>
        /// <param name="tx">Transaction</param>
        protected void Child_Update(DbTransaction tx)
        {
            SqlDatabase qdb = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("UPDATE  [InvoiceDistribution] ");
            sb.Append("SET     GLAId = @GLAId ");
            sb.Append("       ,Currency = @Currency ");
            sb.Append("       ,Amount = @Amount ");
            sb.Append("       ,TaxDist = @TaxDist ");
            // The WHERE uses both Id and InvoiceId and neither appears in SET, so an update
            // changes only the other four columns. If the in-memory InvoiceId differs from the
            // stored one, no row matches, and nothing here raises an error because the
            // affected-row count is not checked.
            sb.Append("WHERE   Id = @InvoiceDistributionId ");
            sb.Append("AND     InvoiceId = @InvoiceId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(qdb, sb.ToString()))
            {
                // Enlisted in the caller's transaction in the same way as the insert.
                command.Connection = tx.Connection;
                command.Transaction = tx;
                qdb.AddInParameter(command, "@InvoiceDistributionId", DbType.Guid, ReadProperty(InvoiceDistributionIdProperty));
                qdb.AddInParameter(command, "@InvoiceId", DbType.Guid, ReadProperty(InvoiceIdProperty));
                qdb.AddInParameter(command, "@GLAId", DbType.Guid, ReadProperty(GLAIdProperty).DBValue);
                qdb.AddInParameter(command, "@Currency", DbType.AnsiString, ReadProperty(CurrencyProperty));
                qdb.AddInParameter(command, "@Amount", DbType.Decimal, ReadProperty(AmountProperty));
                qdb.AddInParameter(command, "@TaxDist", DbType.Boolean, ReadProperty(TaxDistProperty));
                command.ExecuteNonQuery();
            }

            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Self deletes the <see cref="InvoiceDistributionEntity">item</see>
        /// </summary>
        /// <param name="tx">Transaction</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase qdb = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("DELETE  InvoiceDistribution ");
            // Deletes by Id alone, whereas the update also matches on InvoiceId.
            sb.Append("WHERE   Id = @InvoiceDistributionId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(qdb, sb.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                qdb.AddInParameter(command, "@InvoiceDistributionId", DbType.Guid, ReadProperty(InvoiceDistributionIdProperty));

                command.ExecuteNonQuery();
            }
        }
        #endregion
    }
}
