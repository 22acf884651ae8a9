/*
 * Saves an invoice to the database for the CSLA data portal and removes it on delete. On update,
 * the logged-in user is stamped as the updater. An UPDATE statement is then built: a full rewrite
 * when the status code is "D", otherwise a narrow update of the audit columns and posting date. In
 * the full case, every child collection is first made to write its XML into a shared root element.
 * One transaction then covers the invoice update, an audit row and the saving of invoiced lines
 * from either prepared XML strings or that collected XML, and it rolls back and rethrows on any
 * failure. Deletion goes through a single stored procedure call, keyed by the invoice id and the
 * logged-in user.
 */
namespace Albezo.BusinessServices.Invoice
{
    #region Main Description
    // Business Logic for Invoice Deatils.
    #endregion

    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Data;
    using System.Data.Common;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Text;
    using System.Xml.Linq;

    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.DataTypes;

    using Csla;

    using Microsoft.Practices.EnterpriseLibrary.Data;

    /// <summary>
    /// Main Description
    /// Business Logic for Invoice Deatils.
    /// </summary>
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        #region DataPortal Methods

        /// <summary>
        /// Writes the invoice and, for status "D", its invoiced detail rows, all inside one
        /// transaction opened here, so either every statement lands or none does.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // The user id is read from the CSLA global context under "LoggedInUser" and parsed as
            // a Guid, so a missing key or a non-Guid value throws before any SQL runs; it is
            // loaded first so that both @UpdatedBy and the audit row see the current user.
            this.LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(((HybridDictionary)ApplicationContext.GlobalContext)["LoggedInUser"].ToString())));

            Database db = CPUtilities.CreateDatabase();

            // Shared collection point: the child updates below append elements under this root,
            // and the detail saves later pick them out by element name, such as
            // "InvoicedTimeEntity".
            XElement xTemp = new XElement("root");
            bool shiftTxDates = false;
            // Multiplier handed only to the request-time save; it stays 1 (the full amount) unless
            // split billing replaces it with SplitBillingPercent.
            decimal multiInvBackgroundAmount = decimal.One;
            // Set only when time or request-time rows are saved; it decides whether pending
            // approval adjustments are rejected before commit.
            bool itemadded = false;
            StringBuilder strSQL = new StringBuilder();
            DbCommand dbCommand;

            // The status decides the whole shape of the save: "D" (case-insensitive) rewrites
            // every column and the detail rows, while any other status touches only UpdatedOn,
            // UpdatedBy and InvoicePostingDate.
            if ((this.ReadProperty(StatusProperty).DBValue).ToString().Equals("D", StringComparison.InvariantCultureIgnoreCase))
            {

                // Case-sensitive substring test on the billing type code: for example, a code
                // containing "D" with UseBODailyConversion false sets the flag that both time
                // saves receive.
                if (BillingType.DBValue.ToString().IndexOf("D") >= 0 && !this.UseBODailyConversion)
                    shiftTxDates = true;

                if (SplitBilling)
                    multiInvBackgroundAmount = SplitBillingPercent;

                // Marking every child dirty makes UpdateChildren visit all of them, including
                // unchanged ones, so each one contributes its XML to xTemp and no line is left out
                // of the rebuilt detail rows.
                FixedFees.MakeAllChildrenDirty();
                Products.MakeAllChildrenDirty();
                AdditionalItems.MakeAllChildrenDirty();

                // Runs before the connection and transaction exist; the children get xTemp and a
                // null second argument, and anything they write lands only in memory until the
                // transactional saves below read it.
                FieldManager.UpdateChildren(new object[2] { xTemp, null });

                strSQL.Append("UPDATE  [Invoice] ");
                strSQL.Append("SET     InvoiceFormatId = @InvoiceFormatId ");
                strSQL.Append("       ,DisplayInvoiceID = @DisplayInvoiceID ");
                strSQL.Append("       ,Description = @Description ");
                strSQL.Append("       ,Status = @Status ");
                strSQL.Append("       ,InvoiceDate = @InvoiceDate ");
                strSQL.Append("       ,InvoiceCurrency = @InvoiceCurrency ");
                strSQL.Append("       ,ExchangeApplied = @ExchangeApplied ");
                strSQL.Append("       ,TimeTotal = @TimeTotal ");
                strSQL.Append("       ,WOTimeTotal = @WOTimeTotal ");
                strSQL.Append("       ,TimeTotalAdj = @TimeTotalAdj ");
                strSQL.Append("       ,ExpenseTotal = @ExpenseTotal ");
                strSQL.Append("       ,WOExpenseTotal = @WOExpenseTotal ");
                strSQL.Append("       ,ExpenseTotalAdj = @ExpenseTotalAdj ");
                strSQL.Append("       ,FixedFeeTotal = @FixedFeeTotal ");
                strSQL.Append("       ,AdditionalItemsTotal = @AdditionalItemsTotal ");
                strSQL.Append("       ,AdditionalItemsAdj = @AdditionalItemsAdj ");
                strSQL.Append("       ,TotalAdj = @TotalAdj ");
                strSQL.Append("       ,InvoiceTotal = @InvoiceTotal ");
                strSQL.Append("       ,Paid = @Paid ");
                // The reason is always cleared on a full save, so the @StatusChangeReason
                // parameter bound later has no matching placeholder in this statement.
                strSQL.Append("       ,StatusChangeReason = NULL ");
                strSQL.Append("       ,UseAddress = @UseAddress ");
                strSQL.Append("       ,SupportTotal = @SupportTotal ");
                strSQL.Append("       ,WOSupportTotal = @WOSupportTotal ");
                strSQL.Append("       ,SupportTotalAdj = @SupportTotalAdj ");
                strSQL.Append("       ,ProductTotal = @ProductTotal ");
                strSQL.Append("       ,WOProductTotal = @WOProductTotal ");
                // The timestamp comes from the database server clock, not from the application
                // machine.
                strSQL.Append("       ,UpdatedOn = GetDate() ");
                strSQL.Append("       ,UpdatedBy = @UpdatedBy ");
                strSQL.Append("       ,Deleted = @Deleted ");
                strSQL.Append("       ,IncludeOvertime = @IncludeOvertime ");
                strSQL.Append("       ,OvertimePercentage = @OvertimePercentage ");
                strSQL.Append("       ,ProjectBillingContact = @ProjectBillingContact ");
                strSQL.Append("       ,WorkPerformedFor = @WorkPerformedFor ");
                strSQL.Append("       ,BillingContactId = @BillingContactId ");
                strSQL.Append("       ,OldTax = @OldTax ");
                strSQL.Append("       ,TaxExempt = @TaxExempt ");
                strSQL.Append("       ,PaymentDueDate = @PaymentDueDate ");
                strSQL.Append("       ,InvoicePostingDate = @InvoicePostingDate ");
                strSQL.Append("       ,RemitToAddress = @RemitToAddress ");
                strSQL.Append("       ,TaxOnRecordDate = @TaxOnRecordDate ");
                strSQL.Append("       ,GroupByProjectResourceAndRate = @GroupByProjectResourceAndRate ");
                strSQL.Append("       ,UseExpenseReportCurrency = @UseExpenseReportCurrency ");
                strSQL.Append("       ,TaxableAmount = @TaxableAmount ");
                strSQL.Append("       ,TaxOnSum = @TaxOnSum ");
                strSQL.Append("       ,InvoiceLanguage = @InvoiceLanguage ");
                // HtmlText is reset to an empty string on every full save.
                strSQL.Append("       ,HtmlText = '' ");
            }
            else
            {
                // Narrow form for non-"D" statuses: only these two parameters plus @InvoiceID are
                // referenced, and only those are guaranteed to be bound below.
                strSQL.Append("UPDATE  [Invoice] ");
                strSQL.Append("SET     UpdatedOn = GetDate() ");
                strSQL.Append("       ,UpdatedBy = @UpdatedBy ");
                strSQL.Append("       ,InvoicePostingDate = @InvoicePostingDate ");
            }

            // Both branches share this key clause, so exactly one invoice row is targeted by
            // InvoiceID.
            strSQL.Append("WHERE   InvoiceID = @InvoiceID ");

            // The connection is cast to SqlConnection, so this path requires the configured
            // database to be SQL Server.
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                // This single transaction is passed to the audit insert, every detail save, the
                // adjustment rejection and the non-"D" child update, so they commit or roll back
                // together.
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    
                    // The command is attached to the same connection and transaction by hand,
                    // because GetSqlStringCommand only receives the SQL text.
                    using (dbCommand = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
                    {
                        dbCommand.Connection = conn;
                        dbCommand.Transaction = tx;

                        // The status is tested again so the bound parameters line up with the SQL
                        // branch chosen above; the full set is bound only when the full UPDATE
                        // text was built.
                        if (this.ReadProperty(StatusProperty).DBValue.ToString().Equals("D", StringComparison.InvariantCultureIgnoreCase))
                        {
                            db.AddInParameter(dbCommand, "@CustomerID", DbType.Guid, this.ReadProperty(CustomerIDProperty).DBValue);
                            db.AddInParameter(dbCommand, "@EngagementID", DbType.Guid, this.ReadProperty(EngagementIDProperty).DBValue);
                            db.AddInParameter(dbCommand, "@BillingOfficeID", DbType.Guid, this.ReadProperty(BillingOfficeIDProperty).DBValue);
                            db.AddInParameter(dbCommand, "@InvoiceFormatId", DbType.Guid, this.ReadProperty(InvoiceFormatIdProperty).DBValue);
                            db.AddInParameter(dbCommand, "@DisplayInvoiceID", DbType.String, this.ReadProperty(DisplayInvoiceIDProperty));
                            db.AddInParameter(dbCommand, "@Description", DbType.String, this.ReadProperty(DescriptionProperty));
                            db.AddInParameter(dbCommand, "@Status", DbType.AnsiString, this.ReadProperty(StatusProperty).DBValue);
                            db.AddInParameter(dbCommand, "@StatusChangeDate", DbType.DateTime, this.ReadProperty(StatusChangeDateProperty).DBValue);
                            db.AddInParameter(dbCommand, "@StatusChangedBy", DbType.Guid, this.ReadProperty(StatusChangedByProperty).DBValue);
                            db.AddInParameter(dbCommand, "@InvoiceDate", DbType.DateTime, this.ReadProperty(InvoiceDateProperty).DBValue);
                            db.AddInParameter(dbCommand, "@InvoiceCurrency", DbType.AnsiString, this.ReadProperty(InvoiceCurrencyProperty).DBValue.ToString());
                            db.AddInParameter(dbCommand, "@ExchangeApplied", DbType.AnsiString, this.ReadProperty(ExchangeAppliedProperty));
                            db.AddInParameter(dbCommand, "@TimeTotal", DbType.Decimal, this.ReadProperty(TimeTotalProperty));
                            db.AddInParameter(dbCommand, "@WOTimeTotal", DbType.Decimal, this.ReadProperty(WOTimeTotalProperty));
                            db.AddInParameter(dbCommand, "@TimeTotalAdj", DbType.Decimal, this.ReadProperty(TimeTotalAdjProperty));
                            db.AddInParameter(dbCommand, "@ExpenseTotal", DbType.Decimal, this.ReadProperty(ExpenseTotalProperty));
                            db.AddInParameter(dbCommand, "@WOExpenseTotal", DbType.Decimal, this.ReadProperty(WOExpenseTotalProperty));
                            db.AddInParameter(dbCommand, "@ExpenseTotalAdj", DbType.Decimal, this.ReadProperty(ExpenseTotalAdjProperty));
                            db.AddInParameter(dbCommand, "@FixedFeeTotal", DbType.Decimal, this.ReadProperty(FixedFeeTotalProperty));
                            db.AddInParameter(dbCommand, "@AdditionalItemsTotal", DbType.Decimal, this.ReadProperty(AdditionalItemsTotalProperty));
                            db.AddInParameter(dbCommand, "@AdditionalItemsAdj", DbType.Decimal, this.ReadProperty(AdditionalItemsAdjProperty));
                            db.AddInParameter(dbCommand, "@TotalAdj", DbType.Decimal, this.ReadProperty(TotalAdjProperty));
                            db.AddInParameter(dbCommand, "@InvoiceTotal", DbType.Decimal, this.ReadProperty(InvoiceTotalProperty));
                            db.AddInParameter(dbCommand, "@Paid", DbType.Boolean, this.ReadProperty(PaidProperty));
                            db.AddInParameter(dbCommand, "@StatusChangeReason", DbType.String, this.ReadProperty(StatusChangeReasonProperty));
                            db.AddInParameter(dbCommand, "@UseAddress", DbType.Int32, this.ReadProperty(UseAddressProperty));
                            db.AddInParameter(dbCommand, "@SupportTotal", DbType.Decimal, this.ReadProperty(SupportTotalProperty));
                            db.AddInParameter(dbCommand, "@WOSupportTotal", DbType.Decimal, this.ReadProperty(WOSupportTotalProperty));
                            db.AddInParameter(dbCommand, "@SupportTotalAdj", DbType.Decimal, this.ReadProperty(SupportTotalAdjProperty));
                            db.AddInParameter(dbCommand, "@ProductTotal", DbType.Decimal, this.ReadProperty(ProductTotalProperty));
                            db.AddInParameter(dbCommand, "@WOProductTotal", DbType.Decimal, this.ReadProperty(WOProductTotalProperty));
                            db.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, this.ReadProperty(DeletedProperty));
                            db.AddInParameter(dbCommand, "@IncludeOvertime", DbType.Boolean, this.ReadProperty(IncludeOvertimeProperty));
                            db.AddInParameter(dbCommand, "@OvertimePercentage", DbType.Decimal, this.ReadProperty(OvertimePercentageProperty));
                            db.AddInParameter(dbCommand, "@ProjectBillingContact", DbType.Boolean, this.ReadProperty(ProjectBillingContactProperty));
                            db.AddInParameter(dbCommand, "@WorkPerformedFor", DbType.Guid, this.ReadProperty(WorkPerformedForProperty).DBValue);
                            db.AddInParameter(dbCommand, "@BillingContactId", DbType.Guid, this.ReadProperty(BillingContactIdProperty).DBValue);
                            db.AddInParameter(dbCommand, "@OldTax", DbType.Boolean, this.ReadProperty(OldTaxProperty));
                            db.AddInParameter(dbCommand, "@TaxExempt", DbType.Boolean, this.ReadProperty(TaxExemptProperty));
                            db.AddInParameter(dbCommand, "@PaymentDueDate", DbType.DateTime, this.ReadProperty(PaymentDueDateProperty).DBValue);
                            db.AddInParameter(dbCommand, "@RemitToAddress", DbType.Guid, this.ReadProperty(RemitToAddressProperty).DBValue);
                            db.AddInParameter(dbCommand, "@TaxOnRecordDate", DbType.Boolean, this.ReadProperty(TaxOnRecordDateProperty));
                            db.AddInParameter(dbCommand, "@GroupByProjectResourceAndRate", DbType.Boolean, this.ReadProperty(GroupByProjectResourceAndRateProperty));
                            db.AddInParameter(dbCommand, "@UseExpenseReportCurrency", DbType.Boolean, this.ReadProperty(UseExpenseReportCurrencyProperty));
                            db.AddInParameter(dbCommand, "@TaxableAmount", DbType.Decimal, this.ReadProperty(TaxableAmountProperty));
                            db.AddInParameter(dbCommand, "@TaxOnSum", DbType.Boolean, this.ReadProperty(TaxOnSumProperty));
                            db.AddInParameter(dbCommand, "@InvoiceLanguage", DbType.String, this.ReadProperty(invoiceLanguageProperty).DBValue);
                        }

                        // These three are bound in both branches because both SQL forms reference
                        // them.
                        db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoicePostingDate", DbType.DateTime, this.ReadProperty(InvoicePostingDateProperty).DBValue);
                        db.AddInParameter(dbCommand, "@InvoiceID", DbType.Guid, this.ReadProperty(InvoiceIDProperty));

                        dbCommand.ExecuteNonQuery();
                    }

                    // The audit row is written after the invoice update and inside the same
                    // transaction, so a failed audit rolls back the update.
                    this.InsertInvoiceAudit(tx, false);

                    // Only the "D" status saves the detail rows; each kind comes from either its
                    // prepared XML string or the matching elements in xTemp.
                    if (this.ReadProperty(StatusProperty).DBValue.ToString().Equals("D", StringComparison.InvariantCultureIgnoreCase))
                    {                        
                        IEnumerable<XElement> xEle;
                        // InvoicedTimeEntity list
                        if (this.SaveTimeXML.Length > 0)
                        {
                            // A non-empty SaveTimeXML takes priority: the string-based overload is
                            // used and the xTemp time elements are not consulted at all.
                            this.SaveInvoicedTime(tx, shiftTxDates);
                            itemadded = true;
                        }
                        else
                        {
                            xEle = xTemp.Elements("InvoicedTimeEntity");
                            // The save is skipped when the children produced no elements of this
                            // name, so an invoice with no time lines issues no time statements.
                            if (xEle.Count() > 0)//Fatal-3545
                            {
                                this.SaveInvoicedTime(tx, xEle, shiftTxDates);
                                itemadded = true;
                            }
                           
                        }

                        // InvoicedRequestTimeEntity list
                        if (this.SaveRequestTimeXML.Length > 0)
                        {
                            // Request time is the only detail save that receives the split-billing
                            // multiplier; for example, with SplitBillingPercent at 0.5 it gets 0.5
                            // instead of 1.
                            this.SaveInvoicedRequestTime(tx, shiftTxDates, multiInvBackgroundAmount);
                            itemadded = true;
                        }
                        else
                        {
                            xEle = xTemp.Elements("InvoicedRequestTimeEntity");
                            if (xEle.Count() > 0)//Fatal-3545
                            {
                                this.SaveInvoicedRequestTime(tx, xEle, shiftTxDates, multiInvBackgroundAmount);
                                itemadded = true;
                            }
                           
                        }

                        // InvoiceExpenseEntity
                        if (this.SaveExpenseXML.Length > 0)
                        {
                            // Expense saves follow the same string-or-xTemp choice but never set
                            // itemadded, so expenses alone do not trigger adjustment rejection.
                            this.SaveInvoicedExpenses(tx);
                        }
                        else
                        {
                            xEle = xTemp.Elements("InvoicedExpensesEntity");
                            if (xEle.Count() > 0)//Fatal-3545
                            {
                                this.SaveInvoicedExpenses(tx, xEle);
                            }
                           
                        }

                        // InvoicedProductEntity
                        xEle = xTemp.Elements("InvoicedProductEntity");

                        if (xEle.Count() > 0)//Fatal-3545
                        {
                            this.SaveInvoicedProducts(tx, xEle);
                        }

                        // InvoicedFixedFeeEntity
                        xEle = xTemp.Elements("InvoicedFixedFeeEntity");
                        if (xEle.Count() > 0)//Fatal-3545
                        {
                            this.SaveInvoicedFixedFees(tx, xEle);
                        }
                        

                        // AdditionalItemsEntity
                        xEle = xTemp.Elements("AdditionalItemsEntity");
                        if (xEle.Count() > 0)//Fatal-3545
                        {
                            this.SaveInvoicedAdditionalItems(tx, xEle);
                        }
                        

                        // InvoiceTaxScheduleEntity
                        xEle = xTemp.Elements("InvoiceTaxScheduleEntity");
                        // Tax schedules are saved before the tax rows that follow, within the same
                        // transaction.
                        if (xEle.Count() > 0)//Fatal-3545
                        {
                            this.SaveInvoicedTaxSchedules(tx, xEle);
                        }

                        // InvoiceTaxEntity
                        xEle = xTemp.Elements("InvoiceTaxEntity");

                        if (xEle.Count() > 0)//Fatal-3545
                        {
                            this.SaveInvoicedTaxes(tx, xEle);
                        }
                    }
                    else
                    {
                        // Non-"D" path: the children are updated with the open transaction and
                        // this invoice as arguments, so their writes join the same commit, unlike
                        // the "D" path, where they only produced XML before the connection opened.
                        FieldManager.UpdateChildren(new object[2] { tx, this });
                    }

                    // Pending approval adjustments are rejected only when time or request-time
                    // rows were saved, and within the same transaction, so they commit together.
                    if (itemadded)
                    {
                        this.RejectPendingApprovalAdjustments(tx);
                    }

                    // Commit happens only after every statement above succeeded; any exception
                    // skips it and goes to the rollback.
                    tx.Commit();
                }
                catch (Exception)
                {
                    // The transaction is rolled back, and the bare throw rethrows the original
                    // exception with its stack trace intact for the data portal caller.
                    tx.Rollback();
                    xTemp = null;
                    throw;
                }

                // The explicit close runs only on success; on failure the using block still
                // disposes the connection.
                conn.Close();
                xTemp = null;
            }
        }

        /// <summary>
        ///  Delete invoice record.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Delegates to the criteria-based delete with this object's own InvoiceID, so
            // self-deletion and deletion by id share one path.
            this.DataPortal_Delete(new SingleCriteria<InvoiceEntity, System.Guid>(this.ReadProperty(InvoiceIDProperty)));
        }

        /// <summary>
        /// Delete invoice record.
        /// </summary>
        /// <param name="criteria">SingleCriteria<InvoiceEntity, Guid>: invoice id.</param>
        private void DataPortal_Delete(SingleCriteria<InvoiceEntity, Guid> criteria)
        {
            
            // Deletion is a single stored procedure call on its own connection, with no explicit
            // transaction opened here.
            Database db = CPUtilities.CreateDatabase();

            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                // "daInvoice_Delete" receives the invoice id and the acting user; the @Deleted
                // flag is an output that the procedure fills in.
                using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daInvoice_Delete"))
                {
                    dbCommand.Connection = conn;
                    db.AddInParameter(dbCommand, "@InvoiceId", DbType.Guid, criteria.Value);
                    // The acting user comes from the same "LoggedInUser" global-context entry as
                    // in the update, and it throws the same way when it is missing or not a Guid.
                    db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, new Guid(((HybridDictionary)ApplicationContext.GlobalContext)["LoggedInUser"].ToString()));
                    // The output parameter is declared as Boolean with size 1, so it can be read
                    // back after execution.
                    db.AddOutParameter(dbCommand, "@Deleted", DbType.Boolean, 1);
                    dbCommand.ExecuteNonQuery();
                    // The returned output value is converted to bool after ExecuteNonQuery, the
                    // point at which output parameters are populated.
                    bool deleted = Convert.ToBoolean(db.GetParameterValue(dbCommand, "@Deleted"));
                }
                conn.Close();
            }
        }
        #endregion
    }
}
