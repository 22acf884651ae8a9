/*
 * Saves a new invoice together with its invoiced detail. DataPortal_Insert stamps the creator and
 * updater from the logged-in user and lets the child objects write themselves under an in-memory
 * XML root. It then inserts the Invoice row and runs the history, audit and detail saves on one
 * SQL transaction. Time, request time and expenses come from a pre-built XML string property when
 * it is non-empty, and otherwise from matching child elements in that root. The SaveInvoicedTime
 * overloads and SaveInvoicedRequestTime call stored procedures on the caller's transaction
 * connection. Any exception inside the transaction block rolls the transaction back and is
 * rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Xml.Linq;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;

using Csla;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Invoice
{
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        /// <summary>
        /// Runs when a new InvoiceEntity is saved. The order matters: child objects fill the XML
        /// root before any connection opens. The Invoice row is then inserted first, and history,
        /// audit and detail writes follow on the same transaction, so a failure anywhere after the
        /// insert leaves no partial invoice.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Set true only when the billing type's DB value contains "D" and UseBODailyConversion
            // is false. It is passed to every time and request-time save, but not to expenses or
            // other detail.
            bool bConvertDaysToHours = false;
            // Split multiplier for request time only: it stays 1 unless SplitBilling is set, in
            // which case SplitBillingPercent is passed through unscaled.
            decimal dSplitBilling = 1;
            // Set only when time or request time is written; expenses, products, fixed fees,
            // additional items and taxes leave it false. It decides whether pending approval
            // adjustments are rejected before commit.
            bool workIsSaved = false;

            // GlobalContext["LoggedInUser"] must hold a Guid string; a missing key or a non-Guid
            // value throws here, before any database work starts. CreatedBy and UpdatedBy get the
            // same user.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // IndexOf matches "D" anywhere in the value, so both "D" and a value such as "HD" turn
            // the conversion on, unless UseBODailyConversion is set.
            if (BillingType.DBValue.ToString().IndexOf("D") >= 0 && !UseBODailyConversion)
            {
                bConvertDaysToHours = true;
            }

            if (this.SplitBilling)
            {
                dSplitBilling = SplitBillingPercent;
            }

            // The root is handed to FieldManager.UpdateChildren, and the children are expected to
            // add elements beneath it. The xml.Elements lookups further down read those elements
            // back by name, such as InvoicedTimeEntity or InvoiceTaxEntity.
            XElement xml = new XElement("root");
            //Save all the child objects via the FieldManager
            FieldManager.UpdateChildren(xml, null);

            // The Database object creates the connection and builds every parameter. The helper
            // methods create their own Database but reuse this method's connection through
            // tx.Connection.
            Database db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            // Column order here must match the VALUES list below position by position. Four
            // columns take literals or server expressions instead of parameters: Language, Status,
            // CreatedOn/UpdatedOn and HtmlText.
            sb.Append("INSERT INTO  [Invoice] (");
            sb.Append("             CustomerID ");
            sb.Append("            ,EngagementID ");
            sb.Append("            ,BillingOfficeID ");
            sb.Append("            ,InvoiceID ");
            sb.Append("            ,Language ");
            sb.Append("            ,InvoiceFormatId ");
            sb.Append("            ,DisplayInvoiceID ");
            sb.Append("            ,Description ");
            sb.Append("            ,Status ");
            sb.Append("            ,InvoiceDate ");
            sb.Append("            ,InvoiceCurrency ");
            sb.Append("            ,ExchangeApplied ");
            sb.Append("            ,TimeTotal ");
            sb.Append("            ,WOTimeTotal ");
            sb.Append("            ,TimeTotalAdj ");
            sb.Append("            ,ExpenseTotal ");
            sb.Append("            ,WOExpenseTotal ");
            sb.Append("            ,ExpenseTotalAdj ");
            sb.Append("            ,FixedFeeTotal ");
            sb.Append("            ,AdditionalItemsTotal ");
            sb.Append("            ,AdditionalItemsAdj ");
            sb.Append("            ,TotalAdj ");
            sb.Append("            ,InvoiceTotal ");
            sb.Append("            ,UseAddress ");
            sb.Append("            ,SupportTotal ");
            sb.Append("            ,WOSupportTotal ");
            sb.Append("            ,SupportTotalAdj ");
            sb.Append("            ,ProductTotal ");
            sb.Append("            ,WOProductTotal ");
            sb.Append("            ,CreatedOn ");
            sb.Append("            ,CreatedBy ");
            sb.Append("            ,UpdatedOn ");
            sb.Append("            ,UpdatedBy ");
            sb.Append("            ,IncludeOvertime ");
            sb.Append("            ,OvertimePercentage ");
            sb.Append("            ,ProjectBillingContact ");
            sb.Append("            ,WorkPerformedFor ");
            sb.Append("            ,BillingContactId ");
            sb.Append("            ,TaxExempt ");
            sb.Append("            ,SplitBillingPercent ");
            sb.Append("            ,PaymentDueDate ");
            sb.Append("            ,InvoicePostingDate ");
            sb.Append("            ,RemitToAddress ");
            sb.Append("            ,TaxOnRecordDate ");
            sb.Append("            ,GroupByProjectResourceAndRate ");
            sb.Append("            ,UseExpenseReportCurrency ");
            sb.Append("            ,HtmlText ");
            sb.Append("            ,TaxableAmount ");
            sb.Append("            ,TaxOnSum ");
            sb.Append("            ,InvoiceLanguage ");
            sb.Append(") VALUES (");
            sb.Append("             @CustomerID ");
            sb.Append("            ,@EngagementID ");
            sb.Append("            ,@BillingOfficeID ");
            sb.Append("            ,@InvoiceID ");
            // Language is written as the fixed literal 'E' and is not read from the entity.
            // InvoiceLanguage further down is a separate column bound from a property.
            sb.Append("            ,'E' ");
            sb.Append("            ,@InvoiceFormatId ");
            sb.Append("            ,@DisplayInvoiceID ");
            sb.Append("            ,@Description ");
            // Status is fixed to 'D' for every newly inserted invoice, whatever Status value the
            // entity carries.
            sb.Append("            ,'D' ");
            sb.Append("            ,@InvoiceDate ");
            sb.Append("            ,@InvoiceCurrency ");
            sb.Append("            ,@ExchangeApplied ");
            sb.Append("            ,@TimeTotal ");
            sb.Append("            ,@WOTimeTotal ");
            sb.Append("            ,@TimeTotalAdj ");
            sb.Append("            ,@ExpenseTotal ");
            sb.Append("            ,@WOExpenseTotal ");
            sb.Append("            ,@ExpenseTotalAdj ");
            sb.Append("            ,@FixedFeeTotal ");
            sb.Append("            ,@AdditionalItemsTotal ");
            sb.Append("            ,@AdditionalItemsAdj ");
            sb.Append("            ,@TotalAdj ");
            sb.Append("            ,@InvoiceTotal ");
            sb.Append("            ,@UseAddress ");
            sb.Append("            ,@SupportTotal ");
            sb.Append("            ,@WOSupportTotal ");
            sb.Append("            ,@SupportTotalAdj ");
            sb.Append("            ,@ProductTotal ");
            sb.Append("            ,@WOProductTotal ");
            // CreatedOn and UpdatedOn come from the database server's GetDate(), so both use the
            // server clock and are equal on insert.
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@CreatedBy ");
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@UpdatedBy ");
            sb.Append("            ,@IncludeOvertime ");
            sb.Append("            ,@OvertimePercentage ");
            sb.Append("            ,@ProjectBillingContact ");
            sb.Append("            ,@WorkPerformedFor ");
            sb.Append("            ,@BillingContactId ");
            sb.Append("            ,@TaxExempt ");
            // The scaling happens in SQL, not in C#. For example, a bound value of 0.25 is stored
            // as 25, and a negative percent bound as 0 (see below) is stored as 0.
            sb.Append("            ,@SplitBillingPercent*100 "); //Multipled by 100 for v7.0 -> v8.0 change
            sb.Append("            ,@PaymentDueDate ");
			sb.Append("            ,@InvoicePostingDate ");
			sb.Append("            ,@RemitToAddress ");
			sb.Append("            ,@TaxOnRecordDate ");
            sb.Append("            ,@GroupByProjectResourceAndRate ");
            sb.Append("            ,@UseExpenseReportCurrency ");
            // HtmlText always starts as an empty string on insert.
            sb.Append("            ,'' ");
            sb.Append("            ,@TaxableAmount ");
            sb.Append("            ,@TaxOnSum ");
            sb.Append("            ,@InvoiceLanguage ");
            sb.Append(")");

            // The connection is owned by this using block. The transaction is begun on it, and
            // every helper called below attaches its command to tx.Connection, so all writes share
            // one connection and transaction.
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();

                try
                {

                    // The command is built from db rather than from conn, so both the connection
                    // and the transaction must be set by hand, or it would run outside the
                    // transaction.
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = tx;

                        // Properties wrapped in field types are bound through .DBValue. InvoiceID,
                        // the strings, decimals and booleans are passed directly from
                        // ReadProperty.
                        db.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                        db.AddInParameter(cmd, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                        db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                        db.AddInParameter(cmd, "@InvoiceFormatId", DbType.Guid, ReadProperty(InvoiceFormatIdProperty).DBValue);
                        db.AddInParameter(cmd, "@DisplayInvoiceID", DbType.String, ReadProperty(DisplayInvoiceIDProperty));
                        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, ReadProperty(InvoiceDateProperty).DBValue);
                        // ToString is called on DBValue here, so the currency field must carry a
                        // non-null value; it is sent as a non-Unicode string.
                        db.AddInParameter(cmd, "@InvoiceCurrency", DbType.AnsiString, ReadProperty(InvoiceCurrencyProperty).DBValue.ToString());
                        db.AddInParameter(cmd, "@ExchangeApplied", DbType.AnsiString, ReadProperty(ExchangeAppliedProperty));
                        db.AddInParameter(cmd, "@TimeTotal", DbType.Decimal, ReadProperty(TimeTotalProperty));
                        db.AddInParameter(cmd, "@WOTimeTotal", DbType.Decimal, ReadProperty(WOTimeTotalProperty));
                        db.AddInParameter(cmd, "@TimeTotalAdj", DbType.Decimal, ReadProperty(TimeTotalAdjProperty));
                        db.AddInParameter(cmd, "@ExpenseTotal", DbType.Decimal, ReadProperty(ExpenseTotalProperty));
                        db.AddInParameter(cmd, "@WOExpenseTotal", DbType.Decimal, ReadProperty(WOExpenseTotalProperty));
                        db.AddInParameter(cmd, "@ExpenseTotalAdj", DbType.Decimal, ReadProperty(ExpenseTotalAdjProperty));
                        db.AddInParameter(cmd, "@FixedFeeTotal", DbType.Decimal, ReadProperty(FixedFeeTotalProperty));
                        db.AddInParameter(cmd, "@AdditionalItemsTotal", DbType.Decimal, ReadProperty(AdditionalItemsTotalProperty));
                        db.AddInParameter(cmd, "@AdditionalItemsAdj", DbType.Decimal, ReadProperty(AdditionalItemsAdjProperty));
                        db.AddInParameter(cmd, "@TotalAdj", DbType.Decimal, ReadProperty(TotalAdjProperty));
                        db.AddInParameter(cmd, "@InvoiceTotal", DbType.Decimal, ReadProperty(InvoiceTotalProperty));
                        db.AddInParameter(cmd, "@UseAddress", DbType.Int32, ReadProperty(UseAddressProperty));
                        db.AddInParameter(cmd, "@SupportTotal", DbType.Decimal, ReadProperty(SupportTotalProperty));
                        db.AddInParameter(cmd, "@WOSupportTotal", DbType.Decimal, ReadProperty(WOSupportTotalProperty));
                        db.AddInParameter(cmd, "@SupportTotalAdj", DbType.Decimal, ReadProperty(SupportTotalAdjProperty));
                        db.AddInParameter(cmd, "@ProductTotal", DbType.Decimal, ReadProperty(ProductTotalProperty));
                        db.AddInParameter(cmd, "@WOProductTotal", DbType.Decimal, ReadProperty(WOProductTotalProperty));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@IncludeOvertime", DbType.Boolean, ReadProperty(IncludeOvertimeProperty));
                        db.AddInParameter(cmd, "@OvertimePercentage", DbType.Decimal, ReadProperty(OvertimePercentageProperty));
                        db.AddInParameter(cmd, "@ProjectBillingContact", DbType.Boolean, ReadProperty(ProjectBillingContactProperty));
                        db.AddInParameter(cmd, "@WorkPerformedFor", DbType.Guid, ReadProperty(WorkPerformedForProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingContactId", DbType.Guid, ReadProperty(BillingContactIdProperty).DBValue);
                        db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, ReadProperty(TaxExemptProperty));
                        //v12 column changed decimal(12,4) to decimal(3,0), below if block will avoid the overflow
                        if (SplitBillingPercent < 0)
                        {
                            db.AddInParameter(cmd, "@SplitBillingPercent", DbType.Decimal, 0);
                        }
                        else
                        {
                            db.AddInParameter(cmd, "@SplitBillingPercent", DbType.Decimal, ReadProperty(SplitBillingPercentProperty));
                        }

                        db.AddInParameter(cmd, "@PaymentDueDate", DbType.DateTime, ReadProperty(PaymentDueDateProperty).DBValue);
                        db.AddInParameter(cmd, "@InvoicePostingDate", DbType.DateTime, ReadProperty(InvoicePostingDateProperty).DBValue);
                        db.AddInParameter(cmd, "@RemitToAddress", DbType.Guid, ReadProperty(RemitToAddressProperty).DBValue);
						db.AddInParameter(cmd, "@TaxOnRecordDate", DbType.Boolean, ReadProperty(TaxOnRecordDateProperty));
                        db.AddInParameter(cmd, "@GroupByProjectResourceAndRate", DbType.Boolean, ReadProperty(GroupByProjectResourceAndRateProperty));
                        db.AddInParameter(cmd, "@UseExpenseReportCurrency", DbType.Boolean, ReadProperty(UseExpenseReportCurrencyProperty));
                        db.AddInParameter(cmd, "@TaxableAmount", DbType.Decimal, ReadProperty(TaxableAmountProperty));
                        db.AddInParameter(cmd, "@TaxOnSum", DbType.Boolean, ReadProperty(TaxOnSumProperty));
                        // invoiceLanguageProperty is bound through DBValue as a Unicode string,
                        // unlike InvoiceCurrency, which goes as AnsiString.
                        db.AddInParameter(cmd, "@InvoiceLanguage", DbType.String, ReadProperty(invoiceLanguageProperty).DBValue);

						// Any SQL error here jumps to the catch, which rolls back before anything
						// else has been written.
						cmd.ExecuteNonQuery();
                    }

                    //Insert into the invoice history
                    InsertInvoiceHistory(tx);

                    // History and audit run after the Invoice row exists and before any detail
                    // rows, inside the same transaction.
                    InsertInvoiceAudit(tx, true);

                    // A non-empty SaveTimeXML takes precedence, and any InvoicedTimeEntity
                    // children in xml are ignored. An empty string falls back to the children.
                    // Length requires the property to be non-null.
                    if (this.SaveTimeXML.Length > 0)
                    {
                        SaveInvoicedTime(tx, bConvertDaysToHours);
                        workIsSaved = true;
                    }
                    else
                    {
                        // When no InvoicedTimeEntity elements exist, nothing is saved and
                        // workIsSaved keeps its previous value.
                        IEnumerable<XElement> invoicedTimeList = xml.Elements("InvoicedTimeEntity");
                        //Save all the time from the XML object
                        if (invoicedTimeList.Count() > 0)
                        {

                            SaveInvoicedTime(tx, invoicedTimeList, bConvertDaysToHours);
                            workIsSaved = true;
                        }
                    }
                    // Same precedence as time: the pre-built SaveRequestTimeXML wins over the
                    // child elements. Both paths also receive the split-billing multiplier.
                    if (this.SaveRequestTimeXML.Length > 0)
                    {
                        SaveInvoicedRequestTime(tx, bConvertDaysToHours, dSplitBilling);
                        workIsSaved = true;
                    }
                    else
                    {
                        IEnumerable<XElement> invoicedRequestTimeList = xml.Elements("InvoicedRequestTimeEntity");
                        //Save all the request time from the XML object
                        if (invoicedRequestTimeList.Count() > 0)
                        {
                            SaveInvoicedRequestTime(tx, invoicedRequestTimeList, bConvertDaysToHours, dSplitBilling);
                            workIsSaved = true;
                        }
                    }
                    // Expenses follow the same precedence rule as time, but saving them does not
                    // set workIsSaved.
                    if (this.SaveExpenseXML.Length > 0)
                    {
                        this.SaveInvoicedExpenses(tx);
                    }
                    else
                    {
                        IEnumerable<XElement> invoicedExpenseList = xml.Elements("InvoicedExpensesEntity");
                        //Save all the expenses from the XML object
                        if (invoicedExpenseList.Count() > 0)
                        {
                            this.SaveInvoicedExpenses(tx, invoicedExpenseList);
                        }
                    }

                    // Products, fixed fees, additional items, tax schedules and taxes have no
                    // pre-built XML property. They are saved only from child elements in xml, and
                    // each is skipped when its list is empty.
                    IEnumerable<XElement> invoicedProductList = xml.Elements("InvoicedProductEntity");
                    //Save all the products from the XML object
                    if (invoicedProductList.Count() > 0)
                    {
                        this.SaveInvoicedProducts(tx, invoicedProductList);
                    }

                    IEnumerable<XElement> invoicedFixedFeeList = xml.Elements("InvoicedFixedFeeEntity");
                    //Save all the fixed fees from the XML object
                    if (invoicedFixedFeeList.Count() > 0)
                    {
                        this.SaveInvoicedFixedFees(tx, invoicedFixedFeeList);
                    }
					IEnumerable<XElement> additionalItemsList = xml.Elements("AdditionalItemsEntity");
                    //Save all the additional items from the XML object
                    if (additionalItemsList.Count() > 0)
                    {
                        this.SaveInvoicedAdditionalItems(tx, additionalItemsList);
                    }

                    // Tax schedules are written before taxes, within the same transaction.
                    IEnumerable<XElement> invoicedTaxScheduleList = xml.Elements("InvoiceTaxScheduleEntity");
                    //Save all the tax schedules from the XML object
                    if (invoicedTaxScheduleList.Count() > 0)
                    {
                        this.SaveInvoicedTaxSchedules(tx, invoicedTaxScheduleList);
                    }

                    //Save all the taxes from the XML object
                    IEnumerable<XElement> InvoicedTaxList = xml.Elements("InvoiceTaxEntity");
                    if (InvoicedTaxList.Count() > 0)
                    {
                        this.SaveInvoicedTaxes(tx, InvoicedTaxList);
                    }

                    // Runs only when time or request time was saved, and still inside the
                    // transaction, so a failure here also undoes the invoice insert.
                    if (workIsSaved)
                    {
                        RejectPendingApprovalAdjustments(tx);
                    }

                    // Commit happens only after every step above has succeeded. Until then, no
                    // part of the insert is visible as committed.
                    tx.Commit();

                }
                catch (Exception)
                {
                    // The rollback covers the Invoice row and all detail written so far. A bare
                    // throw rethrows the original exception with its stack, and the using block
                    // still disposes the connection.
                    xml = null;
                    tx.Rollback();
                    throw;

                }

                // Reached only on success; the using block would close the connection anyway.
                conn.Close();
                xml = null;
            }
        }

        /// <summary>
        /// Inserts the invoiced time into the database
        /// </summary>        
        public void SaveInvoicedTime(DbTransaction tx, IEnumerable<XElement> timeList, bool bConvertDaysToHours)
        {
            // Wraps the given elements under a fresh root so the stored procedure receives a
            // single XML document. The command runs on the caller's connection and transaction.
            Database db = CPUtilities.CreateDatabase();

            XElement xml = new XElement("root");
            //Save all of the data passed in 
            xml.Add(timeList);

            // The same stored procedure as the overload below; only the source of @XmlTime
            // differs.
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveTime"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(cmd, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(cmd, "@IncludeOvertime", DbType.Boolean, ReadProperty(IncludeOvertimeProperty));
                db.AddInParameter(cmd, "@OvertimePercentage", DbType.Decimal, ReadProperty(OvertimePercentageProperty));
                // The flag is computed once in DataPortal_Insert from the billing type and
                // UseBODailyConversion.
                db.AddInParameter(cmd, "@ConvertDaysToHours", DbType.Boolean, bConvertDaysToHours);
                // The wrapped root is serialised to a string. An empty timeList still sends an
                // empty root element, though DataPortal_Insert calls this only when the list has
                // elements.
                db.AddInParameter(cmd, "@XmlTime", DbType.Xml, xml.ToString());
                cmd.ExecuteNonQuery();
            }
            xml = null;
        }

        /// <summary>
        /// Sends the SaveTimeXML property as it stands, without wrapping it in a root. Its content
        /// must already have whatever shape daInvoice_SaveTime expects.
        /// </summary>
        public void SaveInvoicedTime(DbTransaction tx, bool bConvertDaysToHours)
        {
            Database db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveTime"))
            {
                // Like the other overloads, this joins the caller's transaction, so its writes
                // commit or roll back with the Invoice row.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(cmd, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(cmd, "@IncludeOvertime", DbType.Boolean, ReadProperty(IncludeOvertimeProperty));
                db.AddInParameter(cmd, "@OvertimePercentage", DbType.Decimal, ReadProperty(OvertimePercentageProperty));
                db.AddInParameter(cmd, "@ConvertDaysToHours", DbType.Boolean, bConvertDaysToHours);
                // Unlike the first overload, no ToString or re-serialisation is done here; the
                // property value is bound directly.
                db.AddInParameter(cmd, "@XmlTime", DbType.Xml, ReadProperty(SaveTimeXMLProperty));
                cmd.ExecuteNonQuery();
            }            
        }

        /// <summary>
        /// Inserts the requested time into the database
        /// </summary>        
        public void SaveInvoicedRequestTime(DbTransaction tx, IEnumerable<XElement> requestTimeList, bool bConvertDaysToHours, decimal dSplitBilling)
        {
            // Request-time counterpart of the first SaveInvoicedTime overload. It wraps the
            // elements under a new root and sends them to daInvoice_SaveRequestTime with two extra
            // values: the main engagement and the split multiplier.
            Database db = CPUtilities.CreateDatabase();

            // As with time, adding elements that already have a parent clones them, so the
            // caller's XML is left unchanged.
            XElement xml = new XElement("root");
            //Save all of the data passed in 
            xml.Add(requestTimeList);
            
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveRequestTime"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                
                db.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(cmd, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                // MainEngagementIdProperty is bound directly, without .DBValue, unlike
                // EngagementID just above.
                db.AddInParameter(cmd, "@MainEngagementID", DbType.Guid, ReadProperty(MainEngagementIdProperty));
                db.AddInParameter(cmd, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(cmd, "@IncludeOvertime", DbType.Boolean, ReadProperty(IncludeOvertimeProperty));
                db.AddInParameter(cmd, "@OvertimePercentage", DbType.Decimal, ReadProperty(OvertimePercentageProperty));
                // Carries the unscaled multiplier from DataPortal_Insert. With SplitBilling set
                // and a percent of 0.25, the procedure receives 0.25 while the Invoice row stores
                // 25. The clamp of negative values to 0 applies only to the Invoice insert, not to
                // this parameter.
                db.AddInParameter(cmd, "@SplitBillPercent", DbType.Decimal, dSplitBilling);
                db.AddInParameter(cmd, "@ConvertDaysToHours", DbType.Boolean, bConvertDaysToHours);
                // The XML parameter name differs from the time procedure's @XmlTime, so the two
                // procedures cannot be swapped without changing the parameter names.
                db.AddInParameter(cmd, "@XmlRequestTime", DbType.Xml, xml.ToString());

                // Runs inside the caller's transaction; an exception here propagates to
                // DataPortal_Insert, which rolls back and rethrows.
                cmd.ExecuteNonQuery();
            }            
            xml = null;
        }
    }
}
