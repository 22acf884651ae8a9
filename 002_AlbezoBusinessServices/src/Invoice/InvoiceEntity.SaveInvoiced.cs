/*
 * Writes an invoice's lines and audit records to SQL Server inside a transaction that the caller
 * already holds. Each public method builds one command, either a stored procedure or, for the
 * history row, an inline INSERT. It points that command at tx.Connection and tx, fills the
 * parameters from the entity's current property values, and executes it without reading any
 * results. The methods that take lists wrap the given XElements in one root element and pass its
 * text as a single XML parameter, so a whole set of lines reaches the procedure in one call. No
 * method commits or rolls back; the caller owns the transaction and the order of calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Transactions;
using System.Web;

using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using System.Xml.Linq;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices.Enumerations;
using System.IO.Compression;
using System.Web.Caching;

namespace Albezo.BusinessServices.Invoice
{
	public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
	{
        #region Business Methods

        /// <summary>
        /// Saves the invoiced request time. 
        /// </summary>
        /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        /// <param name="bConvertDaysToHours"> Boolean to indicate to convert days to hours or not. </param>
        /// <param name="dSplitBilling"> The split billing percentage. </param>
        public void SaveInvoicedRequestTime(DbTransaction tx, bool bConvertDaysToHours, decimal dSplitBilling)
        {
            // CreateDatabase is used here only to build the command and its parameters. The
            // command runs on the transaction's connection, which is assigned a few lines below.
            SqlDatabase db = CPUtilities.CreateDatabase();
            // Disposing the command at the end of this block does not close tx.Connection, so the
            // next save method can reuse that connection in the same transaction.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveRequestTime"))
            {
                // Both assignments are needed. SqlClient refuses to run a command on a connection
                // with a pending local transaction unless Transaction is set, and without the
                // connection the command has nothing to run on. tx must be non-null and its
                // connection open, or this line throws.
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //Parameters
                db.AddInParameter(command, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                // MainEngagementId is passed exactly as read, like InvoiceID, while the
                // surrounding IDs pass their DBValue; keep each form as it stands when editing
                // these parameters.
                db.AddInParameter(command, "@MainEngagementID", DbType.Guid, ReadProperty(MainEngagementIdProperty));
                db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@IncludeOvertime", DbType.Boolean, ReadProperty(IncludeOvertimeProperty));
                db.AddInParameter(command, "@OvertimePercentage", DbType.Decimal, ReadProperty(OvertimePercentageProperty));
                // The split percentage comes from the caller rather than from the entity. The
                // expense, product and fixed-fee saves instead send the entity's SplitBilling
                // flag.
                db.AddInParameter(command, "@SplitBillPercent", DbType.Decimal, dSplitBilling);
                db.AddInParameter(command, "@ConvertDaysToHours", DbType.Boolean, bConvertDaysToHours);
                // The time lines are not built here: the procedure receives whatever XML
                // SaveRequestTimeXMLProperty already holds, so that property must be filled before
                // this method is called.
                db.AddInParameter(command, "@XmlRequestTime", DbType.Xml, ReadProperty(SaveRequestTimeXMLProperty));
                // The affected-row count is discarded, so a call that changes no rows passes
                // silently. A SQL error surfaces as an exception and leaves the rollback to the
                // caller.
                command.ExecuteNonQuery();
            }
            return;
        }

        /// <summary>
        /// Saves the invoiced expense.
        /// </summary>
        /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        public void SaveInvoicedExpenses(DbTransaction tx, IEnumerable<XElement> expenseList)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            // Wrapping the sequence under one root gives the parameter a single top element. For
            // example, three expense elements become one root with three children, and an empty
            // sequence becomes an empty root, so the procedure still receives well-formed XML.
            XElement element = new XElement("root");
            element.Add(expenseList);

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveExpenses"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //Parameters
                db.AddInParameter(command, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                // Expenses send their own percentage, read from the entity, alongside the
                // SplitBilling flag.
                db.AddInParameter(command, "@ExpensePercentage", DbType.Decimal, ReadProperty(ExpensePercentageProperty));
                db.AddInParameter(command, "@SplitBilling", DbType.Boolean, ReadProperty(SplitBillingProperty));
                // The caller's elements are sent as the text of the wrapped tree, not one by one,
                // so a single procedure call handles the whole list.
                db.AddInParameter(command, "@XmlExpenses", DbType.Xml, element.ToString());
                command.ExecuteNonQuery();
            }
            element = null;
            return;
        }

        /// <summary>
        /// Saves the invoiced expense.
        /// </summary>
        /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        public void SaveInvoicedExpenses(DbTransaction tx)
        {
            // This uses the same procedure and parameters as the overload above, except that the
            // XML comes from SaveExpenseXMLProperty rather than from a list the caller supplies.
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveExpenses"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //Parameters
                db.AddInParameter(command, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@ExpensePercentage", DbType.Decimal, ReadProperty(ExpensePercentageProperty));
                db.AddInParameter(command, "@SplitBilling", DbType.Boolean, ReadProperty(SplitBillingProperty));
                // Unlike the list overload, no root is added here, so the property's text must
                // already be in the shape the procedure expects.
                db.AddInParameter(command, "@XmlExpenses", DbType.Xml, ReadProperty(SaveExpenseXMLProperty));
                command.ExecuteNonQuery();
            }
            return;
        }

        /// <summary>
        /// Saves the invoiced product.
        /// </summary>
        /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        public void SaveInvoicedProducts(DbTransaction tx, IEnumerable<XElement> productList)
        {
            // Products send no percentage, only the SplitBilling flag together with the wrapped
            // product lines.
            SqlDatabase db = CPUtilities.CreateDatabase();
            XElement element = new XElement("root");
            element.Add(productList);

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveProducts"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //Parameters
                db.AddInParameter(command, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@SplitBilling", DbType.Boolean, ReadProperty(SplitBillingProperty));
                db.AddInParameter(command, "@XmlProducts", DbType.Xml, element.ToString());
                command.ExecuteNonQuery();
            }
            element = null;
            return;
        }
        /// <summary>
        /// Saves the invoiced fixed fee.
        /// </summary>
        /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        public void SaveInvoicedFixedFees(DbTransaction tx, IEnumerable<XElement> fixedfeeList)
        {
            // Fixed fees follow the product path exactly, differing only in the procedure name and
            // the XML parameter name.
            SqlDatabase db = CPUtilities.CreateDatabase();
            XElement element = new XElement("root");
            element.Add(fixedfeeList);

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveFixedFees"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //Parameters
                db.AddInParameter(command, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@SplitBilling", DbType.Boolean, ReadProperty(SplitBillingProperty));
                db.AddInParameter(command, "@XmlFixedFees", DbType.Xml, element.ToString());
                command.ExecuteNonQuery();
            }
            element = null;
            return;
        }
        /// <summary>
        /// Saves the invoiced additional items.
        /// </summary>
        /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        public void SaveInvoicedAdditionalItems(DbTransaction tx, IEnumerable<XElement> additionalItemList)
        {
            // Additional items omit both the split flag and any percentage; the procedure receives
            // only the four IDs and the XML.
            SqlDatabase db = CPUtilities.CreateDatabase();
            XElement element = new XElement("root");
            element.Add(additionalItemList);

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveAdditionalItems"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //Parameters
                db.AddInParameter(command, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(command, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(command, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@XmlAdditionalItems", DbType.Xml, element.ToString());
                command.ExecuteNonQuery();
            }
            element = null;
            return;
        }

        /// <summary>
        /// Tax schedules are keyed by InvoiceID alone, with no customer, engagement or office IDs,
        /// so the invoice ID must already be set.
        /// </summary>
        public void SaveInvoicedTaxSchedules(DbTransaction tx, IEnumerable<XElement> taxScheduleList)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            XElement element = new XElement("root");
            element.Add(taxScheduleList);
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveTaxSchedules"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@XmlTaxSchedules", DbType.Xml, element.ToString());
                command.ExecuteNonQuery();
            }
            element = null;
            return;
        }

        /// <summary>
        /// This follows the same wrap-and-send path as tax schedules but targets the taxes
        /// procedure and its own XML parameter.
        /// </summary>
        public void SaveInvoicedTaxes(DbTransaction tx, IEnumerable<XElement> taxList)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            XElement element = new XElement("root");
            element.Add(taxList);
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoice_SaveTaxes"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(command, "@XmlTaxes", DbType.Xml, element.ToString());
                command.ExecuteNonQuery();
            }
            element = null;
            return;
        }
        /// <summary>
            /// Inserts the invoice history.
            /// </summary>
            /// <param name="tx"> A <see cref="DbTransaction"/> object used to manage the database transaction. </param>
        public void InsertInvoiceHistory(DbTransaction tx)
        {
            // Unlike the other methods, this one builds inline SQL. Every value taken from the
            // entity is bound as a parameter, while the row key, status and timestamp are produced
            // by SQL Server itself.
            SqlDatabase db = CPUtilities.CreateDatabase();
            var sqlString = new StringBuilder();
            sqlString.Append("INSERT INTO  InvoiceHistory (");
            sqlString.Append("             CustomerID ");
            sqlString.Append("            ,EngagementID ");
            sqlString.Append("            ,BillingOfficeID ");
            sqlString.Append("            ,InvoiceID ");
            sqlString.Append("            ,InvoiceHistoryID ");
            sqlString.Append("            ,Status ");
            sqlString.Append("            ,StatusChangedDate ");
            sqlString.Append("            ,StatusChangedBy ");
            sqlString.Append("            ,StatusChangeReason ");
            sqlString.Append(") VALUES (");
            sqlString.Append("             @CustomerID ");
            sqlString.Append("            ,@EngagementID ");
            sqlString.Append("            ,@BillingOfficeID ");
            sqlString.Append("            ,@InvoiceID ");
            // NewId() creates the history row's key on the server, so each call adds a distinct
            // row even when all bound values repeat.
            sqlString.Append("            ,NewId() ");
            // The status is the fixed literal 'D' for every row this method writes; no status
            // property of the entity is read here.
            sqlString.Append("            ,'D' ");
            // GetDate() takes the database server's clock at the moment the INSERT runs, not the
            // application's clock.
            sqlString.Append("            ,GetDate() ");
            sqlString.Append("            ,@StatusChangedBy ");
            sqlString.Append("            ,@StatusChangeReason ");
            sqlString.Append(")");
            // The parameter names below must match the @ markers in the text above. SqlClient
            // binds them by name, so their order need not follow the column list.
            using (DbCommand sqlCommmand = CPUtilities.GetSqlStringCommand(db, sqlString.ToString()))
            {
                sqlCommmand.Connection = tx.Connection;
                sqlCommmand.Transaction = tx;
                //invoice parameters
                db.AddInParameter(sqlCommmand, "@CustomerID", DbType.Guid, ReadProperty(CustomerIDProperty).DBValue);
                db.AddInParameter(sqlCommmand, "@EngagementID", DbType.Guid, ReadProperty(EngagementIDProperty).DBValue);
                db.AddInParameter(sqlCommmand, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(sqlCommmand, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                // The user recorded as changing the status is the entity's CreatedBy value,
                // whereas RejectPendingApprovalAdjustments sends UpdatedBy as its user.
                db.AddInParameter(sqlCommmand, "@StatusChangedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                // StatusChangeReason is passed exactly as read; whatever text it holds goes into
                // the row.
                db.AddInParameter(sqlCommmand, "@StatusChangeReason", DbType.String, ReadProperty(StatusChangeReasonProperty));
                sqlCommmand.ExecuteNonQuery();
            }
        }


        /// <summary>
        /// This runs one stored procedure for this invoice and billing office, passing the FedAudit
        /// flag and UpdatedBy as the acting user. Which adjustments are affected is decided
        /// entirely inside the procedure, since nothing here reads or filters them.
        /// </summary>
        public void RejectPendingApprovalAdjustments(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand sqlCommmand = CPUtilities.GetStoredProcCommand(db, "daInvoice_RejectPendingApprovalAdjustments"))
            {
                sqlCommmand.Connection = tx.Connection;
                sqlCommmand.Transaction = tx;
                db.AddInParameter(sqlCommmand, "@BillingOfficeID", DbType.Guid, ReadProperty(BillingOfficeIDProperty).DBValue);
                db.AddInParameter(sqlCommmand, "@InvoiceID", DbType.Guid, ReadProperty(InvoiceIDProperty));
                db.AddInParameter(sqlCommmand, "@EngagementFedAudit", DbType.Boolean, ReadProperty(FedAuditProperty));
                db.AddInParameter(sqlCommmand, "@UserId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                // As with the saves, this goes through the caller's transaction, so its changes
                // persist only if the caller commits.
                sqlCommmand.ExecuteNonQuery();
            }
        }
        #endregion
    }
}
