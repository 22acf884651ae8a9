/*
 * Runs one server-side check or lookup for the CSLA command, chosen by the CommandType string.
 * Each case builds SQL text in a shared StringBuilder or names a stored procedure, adds parameters
 * taken from the command's own properties, and executes through the database object created at the
 * start. It then writes the answer back into properties such as Found, ReturnInt32, ReturnDecimal,
 * ReturnString, ReturnId, or the address and approver fields. The method never clears these
 * outputs first, so a case that finds no row usually keeps the earlier value; an unknown
 * CommandType throws NotImplementedException.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Engagement
{
    public partial class CheckCommand : CPCommandBase<CheckCommand>
    {
        /// <summary>
        /// Override DataPortal_Execute
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // One database object serves every command built in the chosen case, including the
            // cases that run several queries one after another.
            SqlDatabase db = CPUtilities.CreateDatabase();
            // Most cases append their whole query into this one builder. Cases that run a second
            // query either replace it with a new builder or clear it, so that texts do not run
            // together.
            StringBuilder sql = new StringBuilder();

            // The match is exact and case-sensitive on the CommandType string. A misspelt name
            // reaches the default branch at the end and throws.
            switch (CommandType)
            {
                // Type "0" counts budget lines that are tied to a project. Type "1" counts any
                // undeleted line whose budget still exists. Any other Type leaves sql empty.
                case "IsBudgetUsedProduct":
                    // Type is a string, so "0" and "1" are compared as text. Only these two values
                    // build a query.
                    if (Type == "0")
                    {
                        // Each appended fragment ends with a space so the next fragment does not
                        // fuse with it into one token.
                        sql.Append("SELECT 1 FROM BudgetProduct WITH (NOLOCK) WHERE EngagementProductId=@EngagementProductId ");
                        // A NULL ProjectId is treated like the all-zero id, so both mean "no
                        // project".
                        sql.Append("AND deleted=0 AND ISNULL(ProjectId, '00000000-0000-0000-0000-000000000000')<>'00000000-0000-0000-0000-000000000000' ");
                    }
                    else if (Type == "1")
                    {
                        // This branch checks Deleted and whether the parent Budget row still
                        // exists, not the project link used by Type "0".
                        sql.Append("SELECT 1 FROM BudgetProduct  WITH (NOLOCK) WHERE ");
                        sql.Append(" Deleted=0 and EngagementProductId = @EngagementProductId AND EXISTS(SELECT 1 FROM Budget WITH (NOLOCK) WHERE ");
                        sql.Append("Budget.BudgetId=BudgetProduct.BudgetId) ");
                    }
                    // The text is wrapped as a plain SQL command. Parameters must be added after
                    // it exists and before it executes.
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        // ProductId is sent as the engagement product id; the query matches it
                        // against BudgetProduct.EngagementProductId.
                        db.AddInParameter(dbCommandWrapper, "@EngagementProductId", DbType.Guid, this.ProductId);
                        if (dbCommandWrapper != null)
                        {
                            using
                                (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // Only whether a row exists matters; the selected column is never
                                // read. No row leaves Found as it was.
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Looks for any task tied to the fixed fee in FixedFeeId. Deleted tasks are not
                // filtered out here, unlike in CheckTask.
                case "HasTask":
                    sql.Append("SELECT Top 1 TaskId FROM Tasks  WITH (NOLOCK) WHERE  FixedFeeid = @fixedFeeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        // The parameter name matches @fixedFeeId in the text above; the value
                        // comes from FixedFeeId.
                        db.AddInParameter(dbCommandWrapper, "@fixedFeeId", DbType.Guid, this.FixedFeeId);
                        if (dbCommandWrapper != null)
                        {
                            using
                                (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when the engagement has at least one open, undeleted task.
                case "HasOpenTask":
                    // TOP 1 stops the scan at the first match, since only existence is tested.
                    sql.Append("select top 1 1 from Tasks WITH (NOLOCK) where EngagementId =@engagementId and OpenTask=1 and Deleted=cast(0 as bit)");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using
                                (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when the engagement's customer is undeleted, qualified and
                // allows engagements, and the resource may use it: as its creator, through
                // AvailableToAll, or through a CustomerAvailableTo row.
                case "IsAllowCustomer":
                    sql.Append("SELECT DISTINCT C.CustomerId");
                    // The comma join with C.CustomerId = E.CustomerId in the WHERE clause acts as
                    // an inner join, so an engagement with no customer row gives no result.
                    sql.Append(" FROM Customer C  WITH (NOLOCK), Engagement E  WITH (NOLOCK) ");
                    sql.Append(" WHERE C.CustomerId = E.CustomerId AND C.Deleted = 0 ");
                    sql.Append(" AND E.EngagementId =@engagementId ");
                    sql.Append(" AND (C.CreatedBy =@resource1 OR C.AvailableToAll = 1 OR ");
                    // The nested EXISTS checks the resource's own availability row for this
                    // customer. It is one of three alternatives joined by OR.
                    sql.Append("	(EXISTS(SELECT CA.CustomerId ");
                    sql.Append("		FROM CustomerAvailableTo CA ");
                    sql.Append("		WHERE CA.ResourceId =@resource2 ");
                    sql.Append("			AND CA.CustomerId = C.CustomerId))) ");
                    // Qualified is compared with the text '1', while AllowEngagement is compared
                    // with the number 1.
                    sql.Append(" AND C.Qualified='1' ");
                    sql.Append(" AND C.AllowEngagement = 1 ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        // The same ResourceId value is bound twice, once for each placeholder in
                        // the text.
                        db.AddInParameter(dbCommandWrapper, "@resource1", DbType.Guid, this.ResourceId);
                        db.AddInParameter(dbCommandWrapper, "@resource2", DbType.Guid, this.ResourceId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Reads the auto-numbering option for engagements (entity code 'ENG'). There are
                // no parameters, and only the first row is used.
                case "GetANOption":
                    // The CAST to int lets the reader's GetInt32 read the column whatever integer
                    // type it is stored as.
                    sql.Append("Select Cast(AutoNumberingOption as int) as AutoNumberingOption from AutoNumberingSetup  WITH (NOLOCK) where EntityCode ='ENG'");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        if (dbCommandWrapper != null)
                        {
                            using
                                (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // No setup row leaves ReturnInt32 unchanged, so callers cannot
                                    // tell "no row" from an earlier value.
                                    this.ReturnInt32 = dr.GetInt32("AutoNumberingOption");
                                }
                            }
                        }
                    }
                    break;

                // Reads the AssignGL switch from the revenue configuration. The query has no WHERE
                // and no ORDER BY, so with several rows, which one comes first is not fixed.
                case "AssignGL":
                    sql.Append("select AssignGL from RevenueConfiguration");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // Found copies the stored flag, so it can be set to false
                                    // here, unlike the existence checks that only ever set true.
                                    this.Found = dr.GetBoolean("AssignGL");
                                }
                            }
                        }
                    }
                    break;

                // Reads the billing office's RecognizeRevenue flag into Found. An unknown office
                // leaves Found unchanged.
                case "RecognizeRevenue":
                    sql.Append("SELECT RecognizeRevenue FROM BillingOffice WITH (NOLOCK) WHERE BillingOfficeId=@billingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("RecognizeRevenue");
                                }
                            }
                        }
                    }
                    break;

                case "PreventRateChanges":
                    // Both lock flags are reset to false before the query, and this case does not
                    // set them again. After it runs they are always false.
                    this.BOLockDesubmit = false;
                    this.BOLockTransfer = false;
                    // PreventRateChanges is read from the office's invoice defaults, not from
                    // BillingOffice itself.
                    sql.Append("SELECT PreventRateChanges ");
                    sql.Append("FROM BillingOfficeInvoiceDefaults WHERE BillingOfficeId = @billingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using
                                (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("PreventRateChanges");
                                }
                            }
                        }
                    }
                    break;

                case "GetDeliverableAmount":
                    // The deliverable total adds the non-item fixed fee amounts and, for each
                    // product, quantity times negotiated cost. Nulls count as 0. For example, fees
                    // of 100 and 50 plus a product of 3 × 20 give 210.
                    sql.Append("SELECT SUM(t.total) as total FROM ( ");
                    // Only rows with ScheduleItem = 0 are summed, so schedule items are left out.
                    // The aggregate always returns exactly one row, 0 when no fee matches.
                    sql.Append("SELECT ISNULL(Sum(ISNULL(BillingAmount,0)),0) as total FROM FixedFeeSchedule  WITH (NOLOCK) WHERE EngagementID = @EngagementID AND Deleted=0 AND ScheduleItem = 0 ");
                    // UNION ALL keeps equal values that UNION would drop, so equal amounts are
                    // both counted.
                    sql.Append("Union All ");
                    // Each product row adds Quantity × NegotiatedCost. Because the first branch
                    // always yields a row, the outer SUM never sees an empty set, and a
                    // product-less engagement still gets its fee total.
                    sql.Append("SELECT ISNULL(ISNULL(Quantity,0)*ISNULL(NegotiatedCost,0),0) as total FROM EngagementProduct  WITH (NOLOCK) WHERE EngagementID = @EngagementID AND Deleted = 0 ) as t");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementID", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // The outer SUM is read as a decimal into ReturnDecimal. For
                                    // example, fees 100 and 50 with no products give 150.
                                    this.ReturnDecimal = dr.GetDecimal("total");
                                }
                            }
                        }
                    }
                    break;

                // Reads the hours-per-day setting from the first ServerSettings row into
                // ReturnDecimal. No row leaves ReturnDecimal unchanged.
                case "GetHoursPerDay":
                    sql.Append("Select HoursPerDay From ServerSettings  WITH (NOLOCK)");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnDecimal = dr.GetDecimal("HoursPerDay");
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the engagement has at least one undeleted project that
                // passes the iStatus filter appended below.
                case "HasActiveProject":
                    sql.Append("SELECT	TOP 1 1 ");
                    sql.Append(" FROM	Project P WITH (NOLOCK) ");
                    sql.Append(" WHERE	P.EngagementId=@EngagementId AND P.Deleted=0 ");
                    // iStatus 1 means not closed ('C'), 2 means 'A' only and 3 means 'A' or 'D'.
                    // Any other value leaves any undeleted project counting.
                    if (this.iStatus == 1)
                    {
                        // UPPER makes the status tests ignore letter case, so 'c' counts as closed
                        // too.
                        sql.Append("  AND UPPER(P.ProjectStatus)<>'C' ");
                    }
                    else if (this.iStatus == 2)
                    {
                        sql.Append(" AND UPPER(P.ProjectStatus)='A' ");
                    }
                    else if (this.iStatus == 3)
                    {
                        sql.Append("AND (UPPER(P.ProjectStatus)='A' OR UPPER(P.ProjectStatus)='D') ");
                    }
                    // Each iStatus filter is a fixed text fragment, so the parameter list below is
                    // the same whatever iStatus is.
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the engagement has an undeleted budget. With iType 1, a
                // budget tied to a project does not count.
                case "HasBudget":
                    sql.Append("SELECT	TOP 1 BudgetID ");
                    sql.Append(" FROM	Budget  WITH (NOLOCK) ");
                    sql.Append(" WHERE	EngagementId=@EngagementId AND Deleted=0 ");
                    // iType 1 counts only budgets that are not tied to a project.
                    if (this.iType == 1)
                    {
                        sql.Append("  AND ProjectId is Null ");
                    }
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The text uses @EngagementId and the parameter is added as @engagementId;
                        // both refer to the same value.
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                case "HasNonCommittedCreditNote":
                    // The same function gives credit notes with 'S' and invoices with 'E'.
                    sql.Append("SELECT dbo.F_EngHasNonCommitedInvoice(@engagementId,'S') as Cnt ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // Found copies the function's result column, so it can be set
                                    // false here. A missing row leaves it unchanged.
                                    this.Found = dr.GetBoolean("Cnt");
                                }
                            }
                        }
                    }
                    break;

                // Same function as the credit-note case with 'E', so it checks non-committed
                // invoices for the engagement.
                case "HasNonCommittedInvoice":
                    sql.Append("SELECT dbo.F_EngHasNonCommitedInvoice(@engagementId,'E') as Cnt ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("Cnt");
                                }
                            }
                        }
                    }
                    break;

                // Reads the format type of an undeleted invoice format. A deleted or unknown
                // format leaves ReturnInt32 unchanged.
                case "GetInvoiceFormatType":
                    sql.Append("SELECT FormatType FROM InvoiceFormats WITH (NOLOCK) WHERE InvoiceFormatId=@InvoiceFormatId AND Deleted=0 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@InvoiceFormatId", DbType.Guid, this.InvoiceFormatId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // FormatType is a byte column, so it is read as a byte and
                                    // widened to int.
                                    this.ReturnInt32 = dr.GetByte("FormatType");
                                }
                            }
                        }
                    }
                    break;

                case "HasBillableItem":
                    sql.Append("select top 1 Timeid from Time  WITH (NOLOCK) ");
                    // UNION runs across time, request time and expenses. Time rows that have no
                    // billing rate count even when they are not billable.
                    sql.Append(" where ((Billable=1 and InvoiceStatus=0)or(BillingRate is Null)) And Engagementid=@Engagementid1 ");
                    // UNION merges the three lookups. Any one of time, request time or expense
                    // having a match is enough to return a row.
                    sql.Append(" UNION ");
                    sql.Append(" select top 1 RequestTimeId from RequestTime  WITH (NOLOCK)  ");
                    sql.Append(" where ((Billable=1 and InvoiceStatus=0)or(BillingRate is Null)) And Engagementid=@Engagementid2 ");
                    sql.Append(" UNION ");
                    sql.Append(" select top 1 ExpenseId from Expense  WITH (NOLOCK)  ");
                    // Expenses need both Billable = 1 and InvoiceStatus = 0; they have no
                    // missing-rate alternative like the time branches.
                    sql.Append(" where Engagementid=@Engagementid3 and billable = 1 and invoicestatus = 0 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The same engagement id is bound three times, once for each branch's
                        // placeholder.
                        db.AddInParameter(dbCommandWrapper, "@engagementId1", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@engagementId2", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@engagementId3", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // Any row from any branch sets Found; which table the row came
                                    // from is not recorded.
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when an undeleted fixed fee of the engagement has a RevRec
                // value, that is, RevRec IS NOT NULL.
                case "HasRecognizedFixedFees":
                    sql.Append("Select Top 1 EngagementId FROM FixedFeeSchedule F WITH (NOLOCK)");
                    sql.Append(" WHERE  EngagementId = @EngagementId AND Deleted=0 AND RevRec IS NOT NULL ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Same test as HasRecognizedFixedFees but on engagement products: any undeleted
                // product with RevRec set.
                case "HasRecognizedProducts":
                    sql.Append("Select Top 1 1 FROM EngagementProduct  WITH (NOLOCK)");
                    sql.Append(" WHERE  EngagementID = @EngagementID AND Deleted = 0 AND RevRec IS NOT NULL ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the engagement has at least one undeleted fixed fee with
                // Billed = 1.
                case "HasBilledFixedFees":
                    sql.Append("Select Top 1 EngagementId FROM FixedFeeSchedule F WITH (NOLOCK)");
                    sql.Append(" WHERE  EngagementId = @EngagementId AND Billed=1 AND Deleted=0 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true for an undeleted fixed fee whose RevenueMethod is set and is
                // not '0'. In SQL a NULL already fails <> '0', so the IS NOT NULL test only states
                // that plainly.
                case "HasRevFixedFees":
                    sql.Append("Select Top 1 EngagementId FROM FixedFeeSchedule F WITH (NOLOCK)");
                    sql.Append(" WHERE  EngagementId = @engagementId AND Deleted=0 AND RevenueMethod <> '0' AND RevenueMethod IS NOT NULL ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when any undeleted product of the engagement has Billed = 1.
                case "HasInvoicedProducts":
                    sql.Append("Select Top 1 1 FROM EngagementProduct  WITH (NOLOCK)");
                    sql.Append("  WHERE  EngagementID = @EngagementID AND Deleted = 0 AND Billed = 1 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementID", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Product counterpart of HasRevFixedFees: a RevenueMethod that is set and not '0'
                // counts.
                case "HasRevProducts":
                    sql.Append("Select Top 1 1 FROM EngagementProduct  WITH (NOLOCK) ");
                    sql.Append(" WHERE EngagementID = @EngagementID AND Deleted = 0 AND RevenueMethod <> '0' AND RevenueMethod IS NOT NULL ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementID", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (
                                CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the manager in ResourceId1 passes one of the two access
                // paths below for CustomerId and BillingOfficeId.
                case "EngagementManagerHasBillingOfficeAccess":

                    sql.Append("SELECT R.ResourceId ");
                    sql.Append(" FROM Resources R  WITH (NOLOCK) ");
                    // Only current workgroup memberships (Historical = 0) count, in both branches.
                    sql.Append(" INNER JOIN WorkGroupMember WM  WITH (NOLOCK) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0 ");
                    sql.Append(" INNER JOIN  ResourceFeature RF  WITH (NOLOCK) ON R.ResourceID = RF.ResourceID  ");
                    sql.Append(" INNER JOIN Workgroup W  WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupId  ");
                    // A resource with feature AI counts in either of two ways: directly, or
                    // through a role on an employee resource. Either way it also needs customer
                    // and billing office access.
                    sql.Append(" CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId, @customerId ) f ");
                    // The manager is checked directly by id. The ResourceFeature join requires the
                    // AI feature on the resource itself in this branch.
                    sql.Append(" WHERE R.ResourceId = @managerId ");
                    sql.Append(" AND R.Deleted=0x0 AND RF.FeatureCode ='AI'  ");
                    sql.Append(" AND f.Accessible = 0x1  ");
                    // The billing office check is a scalar function compared with 0x1, so it runs
                    // for each candidate row.
                    sql.Append(" AND dbo.F_AccessCheckBillingOffice(R.ResourceId, @billingOfficeId, 0) = 0x1  ");
                    sql.Append(" UNION ");
                    sql.Append(" SELECT R.ResourceId ");
                    sql.Append(" FROM  Resources R  WITH (NOLOCK) ");
                    sql.Append(" INNER JOIN ResourceRole RR  WITH (NOLOCK) ON R.ResourceId = RR.ResourceId ");
                    sql.Append(" INNER JOIN RoleFeature ROF  WITH (NOLOCK) ON RR.RoleId =  ROF.RoleId ");
                    sql.Append(" INNER JOIN WorkgroupMember WM  WITH (NOLOCK) ON R.ResourceId=WM.ResourceId  AND WM.Historical=0 ");
                    sql.Append(" INNER JOIN Workgroup W  WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupId  ");
                    sql.Append(" CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId, @customerId ) f ");
                    // In this branch the AI feature comes through a role, and only resources of
                    // type 'E' qualify.
                    sql.Append(" WHERE ROF.FeatureCode='AI'  AND R.ResourceType = 'E' ");
                    sql.Append(" AND R.ResourceId = @managerId ");
                    sql.Append(" AND f.Accessible = 0x1  ");
                    sql.Append(" AND dbo.F_AccessCheckBillingOffice(R.ResourceId, @billingOfficeId, 0) = 0x1  ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The manager comes from ResourceId1, not ResourceId, which other cases
                        // use for the current resource.
                        db.AddInParameter(dbCommandWrapper, "@managerId", DbType.Guid, this.ResourceId1);
                        db.AddInParameter(dbCommandWrapper, "@customerId", DbType.Guid, this.CustomerId);
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Asks the database function whether the resource has the feature code in
                // FeatureCode.
                case "HasFeature":
                    sql.Append("select dbo.F_FindResourceFeature(@ResourceId,@FeatureCode)");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@resourceId", DbType.Guid, this.ResourceId);
                        // FeatureCode is sent as a string parameter; the feature code is not built
                        // into the SQL text.
                        db.AddInParameter(dbCommandWrapper, "@FeatureCode", DbType.String, this.FeatureCode);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // The function returns one bit. No row gives false.
                                    this.Found = dr.GetBoolean(0);

                                }
                                else
                                {
                                    // Unlike most cases, the no-row path sets Found to false
                                    // explicitly, so a stale true cannot survive.
                                    this.Found = false;
                                }
                            }
                        }
                    }
                    break;
                // Each branch fills sql and runs LoadAddressProperties. The builder starts empty
                // because nothing was appended before this switch.
                case "GetAddress":
                    // useAddress 0 to 2 pick the customer's Business1 to Business3 address. When a
                    // contact is given, that contact's names are joined in. 3 to 5 use the
                    // contact's business, home or other address. Any other value throws.
                    switch (this.useAddress)
                    {
                        // Case 0 reads Business1 columns. The customer and contact tests use
                        // NULLID, so an id equal to it counts as unset.
                        case 0:
                            // With no customer set, nothing is queried and the address properties
                            // keep their earlier values.
                            if (this.CustomerId != null && this.CustomerId != new Guid(NULLID))
                            {
                                // With a contact, the contact's name parts are selected; without
                                // one, blank strings stand in for them (see the else text), so the
                                // result always has the same columns.
                                if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                                {
                                    sql.Append("SELECT C.Name AS CustomerName, ");
                                    sql.Append(" CA.Prefix AS Prefix, ");
                                    sql.Append(" CA.FirstName AS FirstName, ");
                                    sql.Append(" CA.MiddleName AS MiddleName, ");
                                    sql.Append(" CA.LastName AS LastName, ");
                                    sql.Append(" isnull(CA.Name,'') AS FullName, ");
                                    // The Business1 address columns are aliased to the common
                                    // names Address1 to Address3, City, Postal and so on. Cases 1
                                    // and 2 use the same aliases for Business2 and Business3.
                                    sql.Append(" C.Business1Address AS Address1, ");
                                    sql.Append(" C.Business1AddressLine2 AS Address2, ");
                                    sql.Append(" C.Business1AddressLine3 AS Address3, ");
                                    sql.Append(" C.Business1City AS City, ");
                                    sql.Append(" P.Name AS Province, ");
                                    sql.Append(" P.ProvinceId as ProvinceId, ");
                                    sql.Append(" CT.Description AS Country, ");
                                    sql.Append(" C.Business1Country AS CountryId, ");
                                    sql.Append(" C.Business1Postal AS Postal, ");
                                    sql.Append(" C.Business1WorkLocationGroupId AS WorkLocationGroup, ");
                                    sql.Append(" C.Business1WorkLocationId AS WorkLocation, ");
                                    sql.Append(" CT.Code AS CountryCode ");
                                    sql.Append(" FROM Customer C WITH (NOLOCK)  ");
                                    // The inner join needs the contact to belong to this customer.
                                    // A ContactId of another customer gives no row at all.
                                    sql.Append(" INNER JOIN Contact CA WITH (NOLOCK) ON C.CustomerId=CA.CustomerId ");
                                    // Province and Country are left joins, so a missing or unknown
                                    // province or country leaves those columns NULL but keeps the
                                    // row.
                                    sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON C.Business1Province=P.ProvinceId ");
                                    sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON C.Business1Country = CT.Code ");
                                    sql.Append(" WHERE C.CustomerId=@CustomerId ");
                                    sql.Append(" AND CA.ContactId=@ContactId ");
                                }
                                else
                                {
                                    // No contact: the name columns are selected as empty strings
                                    // so the reader has the same shape as in the contact branch.
                                    sql.Append("SELECT C.Name AS CustomerName,");
                                    sql.Append(" '' AS Prefix,");
                                    sql.Append(" '' AS FirstName,");
                                    sql.Append(" '' AS MiddleName, ");
                                    sql.Append(" '' AS LastName,");
                                    sql.Append(" '' AS FullName,");
                                    sql.Append(" C.Business1Address AS Address1,");
                                    sql.Append(" C.Business1AddressLine2 AS Address2,");
                                    sql.Append(" C.Business1AddressLine3 AS Address3,");
                                    sql.Append(" C.Business1City AS City,");
                                    sql.Append(" P.Name AS Province, ");
                                    sql.Append(" P.ProvinceId as ProvinceId, ");
                                    sql.Append(" CT.Description AS Country, ");
                                    sql.Append(" C.Business1Country AS CountryId, ");
                                    sql.Append(" C.Business1Postal AS Postal,");
                                    sql.Append(" C.Business1WorkLocationGroupId AS WorkLocationGroup,");
                                    sql.Append(" C.Business1WorkLocationId AS WorkLocation, ");
                                    sql.Append(" CT.Code AS CountryCode ");
                                    sql.Append(" FROM Customer C WITH (NOLOCK)  ");
                                    sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON C.Business1Province=P.ProvinceId ");
                                    sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON C.Business1Country = CT.Code ");
                                    sql.Append(" WHERE C.CustomerId=@CustomerId ");
                                }
                                using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                                {
                                    // The customer parameter is added in both branches because
                                    // both texts filter on @CustomerId.
                                    db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);
                                    // @ContactId is added only under the same test that put it in
                                    // the text above.
                                    if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                                    {
                                        db.AddInParameter(dbCommandWrapper, "@ContactId", DbType.Guid, this.ContactId);
                                    }
                                    if (dbCommandWrapper != null)
                                    {
                                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                        {
                                            // The reader is passed on unread;
                                            // LoadAddressProperties decides how to read it. It is
                                            // disposed when the using block ends.
                                            this.LoadAddressProperties(dr);
                                        }
                                    }
                                }
                            }
                            break;
                        // Same as case 0 but with the customer's Business2 address columns.
                        case 1:
                            if (this.CustomerId != null && this.CustomerId != new Guid(NULLID))
                            {
                                if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                                {
                                    sql.Append("SELECT C.Name AS CustomerName, ");
                                    sql.Append(" CA.Prefix AS Prefix, ");
                                    sql.Append(" CA.FirstName AS FirstName, ");
                                    sql.Append(" CA.MiddleName AS MiddleName, ");
                                    sql.Append(" CA.LastName AS LastName, ");
                                    sql.Append(" isnull(CA.Name,'') AS FullName, ");
                                    sql.Append(" C.Business2Address AS Address1, ");
                                    sql.Append(" C.Business2AddressLine2 AS Address2, ");
                                    sql.Append(" C.Business2AddressLine3 AS Address3, ");
                                    sql.Append(" C.Business2City AS City, ");
                                    sql.Append(" P.Name AS Province, ");
                                    sql.Append(" P.ProvinceId as ProvinceId, ");
                                    sql.Append(" CT.Description AS Country, ");
                                    sql.Append(" C.Business2Country AS CountryId, ");
                                    sql.Append(" C.Business2Postal AS Postal, ");
                                    sql.Append(" C.Business2WorkLocationGroupId AS WorkLocationGroup, ");
                                    sql.Append(" C.Business2WorkLocationId AS WorkLocation, ");
                                    sql.Append(" CT.Code AS CountryCode ");
                                    sql.Append(" FROM Customer C WITH (NOLOCK)  ");
                                    // As in case 0, the contact must belong to the customer for
                                    // any row to return.
                                    sql.Append(" INNER JOIN Contact CA WITH (NOLOCK) ON C.CustomerId=CA.CustomerId ");
                                    sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON C.Business2Province=P.ProvinceId ");
                                    sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON C.Business2Country = CT.Code ");
                                    sql.Append(" WHERE C.CustomerId=@CustomerId ");
                                    sql.Append(" AND CA.ContactId=@ContactId ");
                                }
                                else
                                {
                                    sql.Append("SELECT C.Name AS CustomerName, ");
                                    sql.Append(" '' AS Prefix, ");
                                    sql.Append(" '' AS FirstName, ");
                                    sql.Append(" '' AS MiddleName, ");
                                    sql.Append(" '' AS LastName, ");
                                    sql.Append(" '' AS FullName, ");
                                    sql.Append(" C.Business2Address AS Address1, ");
                                    sql.Append(" C.Business2AddressLine2 AS Address2, ");
                                    sql.Append(" C.Business2AddressLine3 AS Address3, ");
                                    sql.Append(" C.Business2City AS City, ");
                                    sql.Append(" P.Name AS Province, ");
                                    sql.Append(" P.ProvinceId as ProvinceId, ");
                                    sql.Append(" CT.Description AS Country, ");
                                    sql.Append(" C.Business2Country AS CountryId, ");
                                    sql.Append(" C.Business2Postal AS Postal, ");
                                    sql.Append(" C.Business2WorkLocationGroupId AS WorkLocationGroup, ");
                                    sql.Append(" C.Business2WorkLocationId AS WorkLocation, ");
                                    sql.Append(" CT.Code AS CountryCode ");
                                    sql.Append(" FROM Customer C WITH (NOLOCK)  ");
                                    sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON C.Business2Province=P.ProvinceId ");
                                    sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON C.Business2Country = CT.Code ");
                                    sql.Append(" WHERE C.CustomerId=@CustomerId ");
                                }
                                using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                                {
                                    // Parameters mirror case 0: @ContactId only when a contact is
                                    // set.
                                    db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);
                                    if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                                    {
                                        db.AddInParameter(dbCommandWrapper, "@ContactId", DbType.Guid, this.ContactId);
                                    }
                                    if (dbCommandWrapper != null)
                                    {
                                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                        {
                                            this.LoadAddressProperties(dr);
                                        }
                                    }
                                }
                            }
                            break;
                        // Same as case 0 but with the customer's Business3 address columns.
                        case 2:
                            if (this.CustomerId != null && this.CustomerId != new Guid(NULLID))
                            {
                                if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                                {
                                    sql.Append("SELECT C.Name AS CustomerName, ");
                                    sql.Append(" CA.Prefix AS Prefix, ");
                                    sql.Append(" CA.FirstName AS FirstName, ");
                                    sql.Append(" CA.MiddleName AS MiddleName, ");
                                    sql.Append(" CA.LastName AS LastName, ");
                                    sql.Append(" isnull(CA.Name,'') AS FullName, ");
                                    sql.Append(" C.Business3Address AS Address1, ");
                                    sql.Append(" C.Business3AddressLine2 AS Address2, ");
                                    sql.Append(" C.Business3AddressLine3 AS Address3, ");
                                    sql.Append(" C.Business3City AS City, ");
                                    sql.Append(" P.Name AS Province, ");
                                    sql.Append(" P.ProvinceId as ProvinceId, ");
                                    sql.Append(" CT.Description AS Country, ");
                                    sql.Append(" C.Business3Country AS CountryId, ");
                                    sql.Append(" C.Business3Postal AS Postal, ");
                                    sql.Append(" C.Business3WorkLocationGroupId AS WorkLocationGroup, ");
                                    sql.Append(" C.Business3WorkLocationId AS WorkLocation, ");
                                    sql.Append(" CT.Code AS CountryCode ");
                                    sql.Append(" FROM Customer C WITH (NOLOCK)  ");
                                    sql.Append(" INNER JOIN Contact CA WITH (NOLOCK) ON C.CustomerId=CA.CustomerId ");
                                    sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON C.Business3Province=P.ProvinceId ");
                                    sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON C.Business3Country = CT.Code ");
                                    sql.Append(" WHERE C.CustomerId=@CustomerId ");
                                    sql.Append(" AND CA.ContactId=@ContactId ");
                                }
                                else
                                {
                                    sql.Append("SELECT C.Name AS CustomerName, ");
                                    sql.Append(" '' AS Prefix, ");
                                    sql.Append(" '' AS FirstName, ");
                                    sql.Append(" '' AS MiddleName, ");
                                    sql.Append(" '' AS LastName, ");
                                    sql.Append(" '' AS FullName, ");
                                    sql.Append(" C.Business3Address AS Address1, ");
                                    sql.Append(" C.Business3AddressLine2 AS Address2, ");
                                    sql.Append(" C.Business3AddressLine3 AS Address3, ");
                                    sql.Append(" C.Business3City AS City, ");
                                    sql.Append(" P.Name AS Province, ");
                                    sql.Append(" P.ProvinceId as ProvinceId, ");
                                    sql.Append(" CT.Description AS Country, ");
                                    sql.Append(" C.Business3Country AS CountryId, ");
                                    sql.Append(" C.Business3Postal AS Postal, ");
                                    sql.Append(" C.Business3WorkLocationGroupId AS WorkLocationGroup, ");
                                    sql.Append(" C.Business3WorkLocationId AS WorkLocation, ");
                                    sql.Append(" CT.Code AS CountryCode ");
                                    sql.Append(" FROM Customer C WITH (NOLOCK)  ");
                                    sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON C.Business3Province=P.ProvinceId ");
                                    sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON C.Business3Country = CT.Code ");
                                    sql.Append(" WHERE C.CustomerId=@CustomerId ");
                                }
                                using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                                {
                                    // @ContactId is again added only under the same test that put
                                    // it in the text.
                                    db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);
                                    if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                                    {
                                        db.AddInParameter(dbCommandWrapper, "@ContactId", DbType.Guid, this.ContactId);
                                    }
                                    if (dbCommandWrapper != null)
                                    {
                                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                        {
                                            this.LoadAddressProperties(dr);
                                        }
                                    }
                                }
                            }
                            break;
                        case 3:
                            // Contact-only addresses need a ContactId. CustomerName comes back as
                            // an empty string.
                            if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                            {
                                // Case 3 reads the contact's own business address and does not
                                // look at CustomerId.
                                sql.Append("SELECT '' AS CustomerName, ");
                                sql.Append(" CA.Prefix AS Prefix, ");
                                sql.Append(" CA.FirstName AS FirstName, ");
                                sql.Append(" CA.MiddleName AS MiddleName, ");
                                sql.Append(" CA.LastName AS LastName, ");
                                sql.Append(" isnull(CA.Name,'') AS FullName, ");
                                sql.Append(" CA.BusinessAddress AS Address1, ");
                                sql.Append(" CA.BusinessAddressLine2 AS Address2, ");
                                sql.Append(" CA.BusinessAddressLine3 AS Address3, ");
                                sql.Append(" CA.BusinessCity AS City, ");
                                sql.Append(" P.Name AS Province, ");
                                sql.Append(" P.ProvinceId as ProvinceId, ");
                                sql.Append(" CT.Description AS Country, ");
                                sql.Append(" CA.BusinessCountry AS CountryId, ");
                                sql.Append(" CA.BusinessPostal AS Postal, ");
                                sql.Append(" CA.BusinessWorkLocationGroupId AS WorkLocationGroup, ");
                                sql.Append(" CA.BusinessWorkLocationId AS WorkLocation, ");
                                sql.Append(" CT.Code AS CountryCode ");
                                // The contact row is the only required table; province and country
                                // stay optional through left joins.
                                sql.Append(" FROM Contact CA WITH (NOLOCK) ");
                                sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON CA.BusinessProvince=P.ProvinceId ");
                                sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON CA.BusinessCountry = CT.Code ");

                                sql.Append(" WHERE CA.ContactId=@ContactId ");

                                using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                                {
                                    // Only @ContactId is bound, matching the single placeholder in
                                    // this text.
                                    db.AddInParameter(dbCommandWrapper, "@ContactId", DbType.Guid, this.ContactId);
                                    if (dbCommandWrapper != null)
                                    {
                                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                        {
                                            this.LoadAddressProperties(dr);
                                        }
                                    }
                                }
                            }
                            break;
                        // Case 4 reads the contact's home address, with the same column aliases as
                        // case 3.
                        case 4:
                            if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                            {
                                sql.Append("SELECT '' AS CustomerName, ");
                                sql.Append(" CA.Prefix AS Prefix, ");
                                sql.Append(" CA.FirstName AS FirstName, ");
                                sql.Append(" CA.MiddleName AS MiddleName, ");
                                sql.Append(" CA.LastName AS LastName, ");
                                sql.Append(" isnull(CA.Name,'') AS FullName, ");
                                sql.Append(" CA.HomeAddress AS Address1, ");
                                sql.Append(" CA.HomeAddressLine2 AS Address2, ");
                                sql.Append(" CA.HomeAddressLine3 AS Address3, ");
                                sql.Append(" CA.HomeCity AS City, ");
                                sql.Append(" P.Name AS Province, ");
                                sql.Append(" P.ProvinceId as ProvinceId, ");
                                sql.Append(" CT.Description AS Country, ");
                                sql.Append(" CA.HomeCountry AS CountryId, ");
                                sql.Append(" CA.HomePostal AS Postal, ");
                                sql.Append(" CA.HomeWorkLocationGroupId AS WorkLocationGroup, ");
                                sql.Append(" CA.HomeWorkLocationId AS WorkLocation, ");
                                sql.Append(" CT.Code AS CountryCode ");
                                sql.Append(" FROM Contact CA WITH (NOLOCK) ");
                                sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON CA.HomeProvince=P.ProvinceId ");
                                sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON CA.HomeCountry = CT.Code ");
                                sql.Append(" WHERE CA.ContactId=@ContactId ");
                                using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                                {
                                    db.AddInParameter(dbCommandWrapper, "@ContactId", DbType.Guid, this.ContactId);
                                    if (dbCommandWrapper != null)
                                    {
                                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                        {
                                            this.LoadAddressProperties(dr);
                                        }
                                    }
                                }
                            }
                            break;
                        // Case 5 reads the contact's other address, with the same column aliases
                        // as case 3.
                        case 5:
                            if (this.ContactId != null && this.ContactId != new Guid(NULLID))
                            {
                                sql.Append("SELECT '' AS CustomerName, ");
                                sql.Append(" CA.Prefix AS Prefix, ");
                                sql.Append(" CA.FirstName AS FirstName, ");
                                sql.Append(" CA.MiddleName AS MiddleName, ");
                                sql.Append(" CA.LastName AS LastName, ");
                                sql.Append(" isnull(CA.Name,'') AS FullName, ");
                                sql.Append(" CA.OtherAddress AS Address1, ");
                                sql.Append(" CA.OtherAddressLine2 AS Address2, ");
                                sql.Append(" CA.OtherAddressLine3 AS Address3, ");
                                sql.Append(" CA.OtherCity AS City, ");
                                sql.Append(" P.Name AS Province, ");
                                sql.Append(" P.ProvinceId as ProvinceId, ");
                                sql.Append(" CT.Description AS Country, ");
                                sql.Append(" CA.OtherCountry AS CountryId, ");
                                sql.Append(" CA.OtherPostal AS Postal, ");
                                sql.Append(" CA.OtherWorkLocationGroupId AS WorkLocationGroup, ");
                                sql.Append(" CA.OtherWorkLocationId AS WorkLocation, ");
                                sql.Append(" CT.Code AS CountryCode ");
                                sql.Append(" FROM Contact CA WITH (NOLOCK) ");
                                sql.Append(" LEFT OUTER JOIN Province P WITH (NOLOCK) ON CA.OtherProvince=P.ProvinceId ");
                                sql.Append(" LEFT OUTER JOIN Country CT WITH (NOLOCK) ON CA.OtherCountry = CT.Code ");
                                sql.Append(" WHERE CA.ContactId=@ContactId ");
                                using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                                {
                                    db.AddInParameter(dbCommandWrapper, "@ContactId", DbType.Guid, this.ContactId);
                                    if (dbCommandWrapper != null)
                                    {
                                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                        {
                                            this.LoadAddressProperties(dr);
                                        }
                                    }
                                }
                            }
                            break;

                        // Any useAddress outside 0 to 5 throws, even though the outer switch has
                        // already matched this CommandType.
                        default:
                            throw new NotImplementedException();
                    }

                    // Ends the GetAddress case after the inner switch; the inner break statements
                    // only leave the inner switch.
                    break;
                // Reads the engagement's UseAddress setting, which is the value GetAddress takes
                // in useAddress.
                case "GetUseAddressByEngagementId":
                    // The query has no NOLOCK hint, unlike most reads in this method.
                    sql.Append("select UseAddress from Engagement where EngagementId=@engagementId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,
                                            sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                    new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // -1 marks an engagement id with no match, which can be told
                                    // apart from any stored UseAddress.
                                    this.ReturnInt32 = dr.GetInt32("UseAddress");

                                }
                                else
                                {
                                    this.ReturnInt32 = -1;
                                }
                            }
                        }
                    }
                    break;
                // Calls the IsEngagementAvailable stored procedure for the engagement and
                // resource, and reads its answer from an output parameter rather than from a
                // result set.
                case "IsEngagementAvailable":
                    using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db,
                                            "IsEngagementAvailable"))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        // The output parameter is declared Int32 with a size of 255, and its value
                        // is read back only after ExecuteNonQuery.
                        db.AddOutParameter(dbCommandWrapper, "@IsEngagementAvailable", DbType.Int32, 255);
                        db.ExecuteNonQuery(dbCommandWrapper);
                        // The procedure's answer comes through the output parameter, which is
                        // set once the command has run to its end.
                        this.ReturnInt32 = Convert.ToInt32(db.GetParameterValue(dbCommandWrapper, "@IsEngagementAvailable"));
                    }
                    break;
                // Found copies the office's Deleted flag. An unknown office leaves Found unchanged
                // rather than treating it as deleted.
                case "IsBillingOfficeDeleted":
                    sql.Append("Select Deleted From BillingOffice  WITH (NOLOCK) Where BillingOfficeId = @billingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("Deleted");
                                }
                            }
                        }
                    }
                    break;
                // Found copies the office's Active flag. No row leaves Found unchanged.
                case "IsBillingOfficeActive":
                    sql.Append("Select Active From BillingOffice  WITH (NOLOCK) Where BillingOfficeId = @billingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("Active");
                                }
                            }
                        }
                    }
                    break;
                // Found copies the office's CostRateToUse flag. GetUseResourceCostRate reads the
                // same column but sets false when there is no row.
                case "CostRateToUse":
                    sql.Append("Select CostRateToUse From BillingOffice  WITH (NOLOCK) Where BillingOfficeId = @billingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("CostRateToUse");
                                }
                            }
                        }
                    }
                    break;
                // Reads the resource's Name into ReturnString. No row leaves ReturnString
                // unchanged.
                case "GetResourceName":
                    sql.Append("select Name from Resources WITH (NOLOCK) where ResourceId=@ResourceId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Name");
                                }
                            }
                        }
                    }
                    break;
                // Reads the billing role's description into ReturnString. No row leaves
                // ReturnString unchanged.
                case "GetBillingRoleName":
                    sql.Append("select Description from BillingRole WITH (NOLOCK) where BillingRoleId=@BillingRoleId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Description");
                                }
                            }
                        }
                    }
                    break;
                // Reads the billing office description into ReturnString. No row leaves
                // ReturnString unchanged.
                case "GetBillingOfficeName":
                    sql.Append("select Description from BillingOffice WITH (NOLOCK) where BillingOfficeId=@BillingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Description");
                                }
                            }
                        }
                    }
                    break;
                // The burden rate comes from a database function given resource, date and cost
                // center; the single result column is read into ReturnDecimal.
                case "GetBurdenRate":
                    sql.Append("SELECT dbo.F_GetBurdenRate(@ResourceId,@EffectiveDate,@CostCenterId) as BurdenRate");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        // EffectiveDate is sent as DateTime, so any time part is passed through to
                        // the function.
                        db.AddInParameter(dbCommandWrapper, "@EffectiveDate", DbType.DateTime, this.EffectiveDate);
                        db.AddInParameter(dbCommandWrapper, "@CostCenterId", DbType.Guid, this.CostCenterId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnDecimal = dr.GetDecimal("BurdenRate");
                                }
                            }
                        }
                    }
                    break;
                case "GetExchangeRate":
                    // Both workgroup ids stay as new Guid(), which is Guid.Empty, so this variant
                    // always passes empty workgroups and today's date to the rate function.
                    Guid GWkgpId = new Guid();
                    Guid WkgpId = new Guid();
                    // The builder is replaced rather than appended to, although here it is still
                    // empty when this case starts.
                    sql = new StringBuilder("Select dbo.F_FindInvoiceExchangeRate(@BillingOfficeId,@GWkgpId,@WkgpId,@ExpenseCurrency,@InvoiceCurrency,@CurrDate) as exchangeRate ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                        db.AddInParameter(dbCommandWrapper, "@GWkgpId", DbType.Guid, GWkgpId);
                        db.AddInParameter(dbCommandWrapper, "@WkgpId", DbType.Guid, WkgpId);
                        // ProductCurrency goes to @ExpenseCurrency and EngagementCurrency to
                        // @InvoiceCurrency, so the rate converts from the product currency to the
                        // engagement currency.
                        db.AddInParameter(dbCommandWrapper, "@ExpenseCurrency", DbType.String, this.ProductCurrency);
                        db.AddInParameter(dbCommandWrapper, "@InvoiceCurrency", DbType.String, this.EngagementCurrency);
                        db.AddInParameter(dbCommandWrapper, "@CurrDate", DbType.DateTime, DateTime.Today);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnDecimal = dr.GetDecimal("exchangeRate");
                                }
                            }
                        }
                    }
                    break;
                case "GetExchangeRateBasedOnDate":
                    // These stay Guid.Empty if the logged-in user has no current workgroup
                    // membership. In that case the rate lookup below still runs with empty
                    // workgroups.
                    Guid guidGetExchangeRateBasedOnDateGWkgpId = new Guid();
                    Guid guidGetExchangeRateBasedOnDateWkgpId = new Guid();
                    // Reads the current workgroup of the logged-in user, whose ids feed the rate
                    // function below.
                    sql.Append("Select GlobalWorkgroupId, WorkgroupID From WorkgroupMember WITH (NOLOCK) where Historical = 0 and ResourceID = @ResourceId ");


                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The logged-in user is read from the CSLA global context rather than from
                        // ResourceId. A missing entry throws when ToString is called on null.
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // Only the first current membership row is used. If a resource
                                // belongs to several workgroups, which one is taken depends on row
                                // order.
                                if (dr.Read())
                                {
                                    // Both ids are read from the same row, so the global and local
                                    // workgroup always belong to one membership.
                                    guidGetExchangeRateBasedOnDateGWkgpId = dr.GetGuid("GlobalWorkgroupId");
                                    guidGetExchangeRateBasedOnDateWkgpId = dr.GetGuid("WorkgroupID");
                                }
                            }
                        }
                    }

                    // A new builder is used so the workgroup query text does not stay in front of
                    // the rate query.
                    sql = new StringBuilder("Select dbo.F_FindInvoiceExchangeRate(@BillingOfficeId,@GWkgpId,@WkgpId,@ExpenseCurrency,@InvoiceCurrency,@CurrDate) as exchangeRate ");

                    // The second command runs after the first reader is disposed, so the two
                    // queries never share an open reader.
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                        db.AddInParameter(dbCommandWrapper, "@GWkgpId", DbType.Guid, guidGetExchangeRateBasedOnDateGWkgpId);
                        db.AddInParameter(dbCommandWrapper, "@WkgpId", DbType.Guid, guidGetExchangeRateBasedOnDateWkgpId);
                        db.AddInParameter(dbCommandWrapper, "@ExpenseCurrency", DbType.String, this.ProductCurrency);
                        db.AddInParameter(dbCommandWrapper, "@InvoiceCurrency", DbType.String, this.EngagementCurrency);
                        // Unlike GetExchangeRate, this passes the caller's EffectiveDate, not
                        // today's date.
                        db.AddInParameter(dbCommandWrapper, "@CurrDate", DbType.DateTime, this.EffectiveDate);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnDecimal = dr.GetDecimal("exchangeRate");
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when the engagement has any resource rate or any billing rate
                // row.
                case "HasServicesRates":
                    sql.Append("SELECT EngagementId FROM EngagementResourceRates  WITH (NOLOCK) WHERE EngagementId = @engagementId ");
                    sql.Append("UNION ");
                    // The second SELECT uses its own placeholder, @engagementId1, which is bound
                    // to the same engagement id.
                    sql.Append("SELECT EngagementId FROM EngagementBillingRates  WITH (NOLOCK) WHERE EngagementId = @engagementId1");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@engagementId1", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when the engagement has any projected resource row. SELECT *
                // returns every column, but only the existence of a row is used.
                case "HasProjectedResources":
                    sql.Append("select * from ProjectedResources  WITH (NOLOCK) WHERE EngagementId = @engagementId ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when the billing role appears in the engagement's request
                // billing rules, its undeleted task assignments, or the assignment history of
                // resources still assigned to it.
                case "IsTask":
                    sql.Append(" SELECT BillingRoleId ");
                    sql.Append("FROM	EngRequestBillingRule ");
                    // The rule branch has no ResourceId filter, so a matching billing rule counts
                    // for any resource.
                    sql.Append("WHERE	deleted=0 AND EngagementId=@engagementId AND BillingRoleId=@BillingRole  ");
                    sql.Append("UNION SELECT TA.BillingRole ");
                    sql.Append("FROM taskAssignment TA  ");
                    sql.Append("WHERE TA.deleted=0 AND  ");
                    sql.Append("TA.EngagementId=@engagementId  ");
                    sql.Append("AND TA.BillingRole=@BillingRole  ");
                    // The ResourceId filter is added to the text and to the parameters under the
                    // same condition. The two places must stay in step, or the placeholder will
                    // have no value.
                    if (!ResourceId.Equals(Guid.Empty))
                        sql.Append("AND TA.ResourceId=@ResourceId ");
                    sql.Append(" UNION ");
                    sql.Append("SELECT TAH.BillingRole ");
                    sql.Append("FROM TaskAssignmentHistory TAH ");
                    sql.Append("WHERE TAH.EngagementId=@engagementId ");
                    sql.Append("AND TAH.BillingRole=@BillingRole ");
                    sql.Append("AND TAH.ResourceId IN (SELECT TA.ResourceId ");
                    sql.Append("FROM taskAssignment TA ");
                    sql.Append("WHERE TA.deleted=0 AND TA.EngagementId=@engagementId)");
                    // This filter follows the closing parenthesis of the IN subquery, so it
                    // applies to the TaskAssignmentHistory branch only.
                    if (!ResourceId.Equals(Guid.Empty))
                        sql.Append("AND TAH.ResourceId=@ResourceId ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // @engagementId and @BillingRole appear in several branches, but each is
                        // bound once, because one parameter serves every use of its name.
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@BillingRole", DbType.Guid, this.BillingRoleId);
                        if (!ResourceId.Equals(Guid.Empty))
                            db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when an active rate-history row for the engagement and
                // billing role starts on EffectiveDate's calendar day.
                case "HasHistoryExists":
                    sql.Append("select TOP 1 1 from BillingRatesEffectiveDates WITH (NOLOCK) ");
                    sql.Append("where EngagementID=@engagementId and BillingRoleId=@billingRoleId and Active=1 ");
                    // Year, month and day are compared separately, so the time part of
                    // EffectiveDate is ignored, unlike in GetBillingRateHistoryId.
                    sql.Append("and year(RateStartDate)=year(@effectiveDate) and month(RateStartDate)=month(@effectiveDate) and day(RateStartDate)=day(@effectivedate) ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@billingRoleId", DbType.Guid, this.BillingRoleId);
                        db.AddInParameter(dbCommandWrapper, "@effectiveDate", DbType.DateTime, this.EffectiveDate);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when the engagement has any undeleted fixed fee, item or not.
                case "HasFixedFees":
                    // This query has no NOLOCK hint, unlike its sibling fixed-fee checks.
                    sql.Append("SELECT Top 1 EngagementId FROM FixedFeeSchedule F WHERE  EngagementId = @engagementId AND Deleted=0 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                case "IsBudgetAllowViewEdit":
                    // When CheckViewEdit is true the edit flag is read, otherwise the view flag.
                    // Found is set only when a row exists and that flag is true.
                    if (this.CheckViewEdit)
                    {
                        // Both texts select one flag column, so GetBoolean(0) below reads
                        // whichever was chosen.
                        sql.Append("SELECT AllowEditTo FROM BudgetAvailableTo  WITH (NOLOCK) WHERE ResourceId = @resourceId AND BudgetId = @budgetId");
                    }
                    else
                    {
                        sql.Append("SELECT AllowViewTo FROM BudgetAvailableTo  WITH (NOLOCK) WHERE ResourceId = @resourceId AND BudgetId = @budgetId");
                    }
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@resourceId", DbType.Guid, this.ResourceId);
                        db.AddInParameter(dbCommandWrapper, "@budgetId", DbType.Guid, this.BudgetId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // Because of the && the flag is read only after a row exists, so a
                                // missing row leaves Found false.
                                if (dr.Read() && dr.GetBoolean(0))
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                // Found becomes true when a request that created ('C') this engagement ('E')
                // exists and is visible to ResourceId through F_IsReqAvail.
                case "HasOriginateRequest":
                    sql.Append("SELECT R.RequestNum  ");
                    sql.Append("FROM Request R  WITH (NOLOCK) INNER JOIN ");
                    sql.Append("RequestEntity RE  WITH (NOLOCK) ON R.RequestId = RE.RequestId ");
                    sql.Append("WHERE (UPPER(RE.RequestEntityType) = 'E') AND (UPPER(RE.Action) = 'C') AND (RE.EntityId = @engagementId) ");
                    // F_IsReqAvail runs for each candidate request; only results above 0 keep the
                    // request.
                    sql.Append("and dbo.F_IsReqAvail(@loginUserId, R.RequestId, R.HelpDeskId, R.QueueId, 0) > 0  ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        // The login user parameter is taken from ResourceId, not from the global
                        // context used by GetExchangeRateBasedOnDate.
                        db.AddInParameter(dbCommandWrapper, "@loginUserId", DbType.Guid, this.ResourceId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Fills the work location and work code defaults in steps. Later steps overwrite
                // earlier ones, so the order of the queries decides which value wins.
                case "GetQuickProjectWorkLocationGroupAndCodeForWorkFlow":
                    // Both flags start false, so when the engagement row is missing both override
                    // queries below still run.
                    bool allLoc = false;
                    bool allWrk = false;

                    sql.Append("SELECT AllLocations, AllWorkCodes FROM Engagement WHERE Engagementid = @Engagementid");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // The flags come from the engagement row and decide whether
                                    // the location and work code overrides below run.
                                    allLoc = dr.GetBoolean("AllLocations");
                                    allWrk = dr.GetBoolean("AllWorkCodes");
                                }
                            }
                        }
                    }

                    // The builder is replaced before each query. Appending to the old one would
                    // run several statements as one text.
                    sql = new StringBuilder();
                    sql.Append("SELECT WorkLocationGroupId, WorkLocationId, WorkCodeCategoryId, WorkCodeId FROM EngagementWorkDefaults WHERE EngagementId = @EngagementId");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // Defaults are set only when an EngagementWorkDefaults row
                                    // exists; otherwise the four properties keep their earlier
                                    // values until an override replaces them.
                                    this.WorklocationGroupId = dr.GetGuid("WorkLocationGroupId");
                                    this.WorkLocationId = dr.GetGuid("WorkLocationId");
                                    this.WorkCodeCategoryId = dr.GetGuid("WorkCodeCategoryId");
                                    this.WorkCodeId = dr.GetGuid("WorkCodeId");
                                }
                            }
                        }
                    }

                    // When the engagement is not open to all locations, the first
                    // EngagementLocations row replaces the default location read above.
                    if (!allLoc)
                    {
                        sql = new StringBuilder();
                        // With no ORDER BY, the first row returned decides the location when the
                        // engagement lists several.
                        sql.Append("SELECT WorklocationGroupId, WorkLocationId FROM EngagementLocations WHERE EngagementId = @EngagementId");

                        using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                        {
                            db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                            if (dbCommandWrapper != null)
                            {
                                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                {
                                    if (dr.Read())
                                    {
                                        this.WorklocationGroupId = dr.GetGuid("WorklocationGroupId");
                                        this.WorkLocationId = dr.GetGuid("WorkLocationId");
                                    }
                                }
                            }
                        }
                    }

                    // In the same way, when the engagement is not open to all work codes, the
                    // first EngagementWorkCodes row replaces the default work code.
                    if (!allWrk)
                    {
                        sql = new StringBuilder();
                        // As with locations, the first returned row decides the work code, and no
                        // order is set.
                        sql.Append("SELECT WorkCodeCategoryId, WorkCodeId FROM EngagementWorkCodes WHERE EngagementId = @EngagementId");

                        using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                        {
                            db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                            if (dbCommandWrapper != null)
                            {
                                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                {
                                    if (dr.Read())
                                    {
                                        this.WorkCodeCategoryId = dr.GetGuid("WorkCodeCategoryId");
                                        this.WorkCodeId = dr.GetGuid("WorkCodeId");
                                    }
                                }
                            }
                        }
                    }

                    break;


                // Reads the same office flag as CostRateToUse, but sets Found false explicitly
                // when the office has no row.
                case "GetUseResourceCostRate":
                    sql.Append("Select costRateToUse From BillingOffice WITH (NOLOCK) Where BillingOfficeId = @billingOfficeId ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("costRateToUse");
                                }
                                else
                                {
                                    this.Found = false;
                                }
                            }
                        }
                    }
                    break;

                // Found copies AllowSoftBooking from the office's invoice defaults. No row leaves
                // Found unchanged.
                case "AllowSoftBooking":
                    sql.Append("select AllowSoftBooking from BillingOfficeInvoiceDefaults WITH (NOLOCK) where billingofficeid = @billingOfficeId ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("AllowSoftBooking");
                                }
                            }
                        }
                    }
                    break;

                // Reads both restriction flags from the office's invoice defaults in one row. No
                // row leaves TaskRestriction and EnablePrjTskRestriction unchanged.
                case "TaskRestrict":
                    sql.Append("select RestrictTaskAssignments, AllowOverrideTaskRestriction from BillingOfficeInvoiceDefaults WITH (NOLOCK) where BillingOfficeId = @billingOfficeId ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@billingOfficeId", DbType.Guid, this.BillingOfficeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // TaskRestriction is true only when restriction is on and an
                                    // override is allowed. EnablePrjTskRestriction mirrors the
                                    // restriction flag alone.
                                    this.TaskRestriction = (dr.GetBoolean("RestrictTaskAssignments") && dr.GetBoolean("AllowOverrideTaskRestriction"));
                                    this.EnablePrjTskRestriction = dr.GetBoolean("RestrictTaskAssignments");
                                }
                            }
                        }
                    }
                    break;

                // Found means "blocked": it becomes true only when the status's workflow step is
                // limited to roles and the resource holds none of those roles. An unknown status,
                // or a step with no roles, leaves Found untouched.
                case "CheckStatus":
                    // SSNGuid stays Guid.Empty when no workflow row matches, which skips both role
                    // queries.
                    Guid SSNGuid = Guid.Empty;
                    bool IsRoleProcess = false;

                    sql.Append("SELECT DISTINCT ES.Code, ES.Description, EWF.Step, EWF.EngagementWorkFlowId, EWF.Billable ");
                    sql.Append("FROM EngagementStatus ES WITH (NOLOCK), EngagementWorkFlow EWF WITH (NOLOCK) ");
                    sql.Append("WHERE ES.Code = EWF.EngagementStatusCode AND ES.Deleted = 0 AND EWF.Unused = 0 ");
                    // The status is matched by Code, and only unused-free workflow rows of the
                    // command's billing office count.
                    sql.Append("AND EWF.BillingOfficeId = @BillingOfficeId and Code = @StatusId ");
                    // Only the first workflow row after ordering by Step is used, so the lowest
                    // step for this status decides.
                    sql.Append("ORDER BY EWF.Step, ES.Description ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                        db.AddInParameter(dbCommandWrapper, "@StatusId", DbType.String, this.StatusId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // Only the workflow id of the first row is read; the other
                                // selected columns are not used.
                                if (dr.Read())
                                {
                                    SSNGuid = dr.GetGuid("EngagementWorkFlowId");
                                }
                            }
                        }
                    }

                    if (SSNGuid != Guid.Empty)
                    {
                        // The builder is cleared and reused here, so the earlier text does not
                        // carry over into this query.
                        sql.Clear();
                        // Any MultiPurposeRoles row for the workflow step means the step is
                        // limited to roles.
                        sql.Append("Select RoleID From MultiPurposeRoles WITH (NOLOCK) Where Id=@gEngagementWorkFlowId ");
                        using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                        {
                            db.AddInParameter(dbCommandWrapper, "@gEngagementWorkFlowId", DbType.Guid, SSNGuid);
                            if (dbCommandWrapper != null)
                            {
                                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                {
                                    if (dr.Read())
                                    {
                                        IsRoleProcess = true;
                                    }
                                }
                            }
                        }

                        if (IsRoleProcess == true)
                        {
                            sql.Clear();
                            // Looks for one of the resource's own roles among those allowed for
                            // the step.
                            sql.Append("Select RoleId From ResourceRole rr WITH (NOLOCK) Where rr.ResourceId=@resourceId ");
                            sql.Append("AND exists (Select 1 From MultiPurposeRoles mr WITH (NOLOCK) Where rr.RoleId=mr.RoleId and mr.Id=@gEngagementWorkFlowId) ");
                            using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                            {
                                db.AddInParameter(dbCommandWrapper, "@resourceId", DbType.Guid, this.ResourceId);
                                db.AddInParameter(dbCommandWrapper, "@gEngagementWorkFlowId", DbType.Guid, SSNGuid);
                                if (dbCommandWrapper != null)
                                {
                                    using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                                    {
                                        // The test is inverted on purpose: having no matching role
                                        // is the case that sets Found.
                                        if (!dr.Read())
                                        {
                                            this.Found = true;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    break;

                // Found becomes true for the fixed fee in FixedFeeId when any of the three
                // branches below returns a row.
                case "CheckBilled":
                    sql.Append(" SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId AND Billed = 1 ");
                    sql.Append("UNION ");
                    // A fixed fee counts as billed when it is billed itself or when one of its
                    // items is billed. It also counts when its billed parent has an item that is
                    // not marked DoNotInvoice.
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE deleted=0 AND ParentFixedFeeId=@FixedFeeId AND ScheduleItem = 1 AND Deleted=0 AND Billed = 1 ");
                    sql.Append("UNION ");
                    sql.Append("SELECT c.FixedFeeId FROM FixedFeeSchedule c  WITH (NOLOCK) inner join FixedfeeSchedule p With (NOLOCK) on c.parentFixedfeeId = p.fixedfeeId ");
                    // This branch repeats c.Deleted = 0 and also checks the parent's Deleted and
                    // Billed, so an item counts only while its billed parent is undeleted.
                    sql.Append("WHERE c.deleted=0 and p.deleted=0 and p.Billed=1 and c.ParentFixedFeeId=@FixedFeeId AND c.ScheduleItem = 1 AND c.Deleted=0 AND c.DoNotInvoice = 0 ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@FixedFeeId", DbType.Guid, this.FixedFeeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found copies Engagement_PL from the revenue configuration. There is no WHERE
                // clause, so the first row returned is used.
                case "Engagement_PL":
                    sql.Append(" SELECT Engagement_PL FROM RevenueConfiguration  WITH (NOLOCK)");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = dr.GetBoolean("Engagement_PL");
                                }
                            }
                        }
                    }
                    break;

                // Reads the debit revenue-recognition GL segment for RevenueType into ReturnId and
                // its description into ReturnString.
                case "DR_RevRec_GLA_Seg_1":
                    // A NULL segment is replaced in SQL by a literal guid, and a missing GL code
                    // by an empty description, so both reads below receive non-null values.
                    sql.Append(" select ISNULL(t.DR_RevRec_GLA_Seg_1, '00000000-0000-0000-0000-000000000000') as DR_RevRec_GLA_Seg_1, ISNULL(cd.Description, '') as Description from RevenueTypeGLA t WITH (NOLOCK) ");
                    sql.Append(" Left outer join GLACodes cd WITH (NOLOCK) on t.DR_RevRec_GLA_Seg_1=cd.ID ");
                    sql.Append(" WHERE t.RevenueType=@RevenueType");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@RevenueType", DbType.String, RevenueType);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // No row for the revenue type leaves ReturnId and ReturnString
                                // unchanged.
                                if (dr.Read())
                                {
                                    this.ReturnId = dr.GetGuid("DR_RevRec_GLA_Seg_1");
                                    this.ReturnString = dr.GetString("Description");
                                }
                            }
                        }
                    }
                    break;

                // Credit counterpart of the debit case: it reads CR_RevRec_GLA_Seg_1 and its
                // description the same way.
                case "CR_RevRec_GLA_Seg_1":
                    sql.Append(" select ISNULL(t.CR_RevRec_GLA_Seg_1, '00000000-0000-0000-0000-000000000000') as CR_RevRec_GLA_Seg_1, ISNULL(c.Description, '') as Description from RevenueTypeGLA t WITH (NOLOCK) ");
                    sql.Append(" Left outer join GLACodes c WITH (NOLOCK) on t.CR_RevRec_GLA_Seg_1=c.ID ");
                    sql.Append(" WHERE t.RevenueType=@RevenueType");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@RevenueType", DbType.String, RevenueType);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnId = dr.GetGuid("CR_RevRec_GLA_Seg_1");
                                    this.ReturnString = dr.GetString("Description");
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the engagement has an undeleted request billing rule
                // passing the iType filter.
                case "HasReqBRule":
                    sql.Append(" SELECT	Top 1 1 FROM EngRequestBillingRule WITH (NOLOCK) ");
                    sql.Append(" WHERE	EngagementId=@EngagementId AND Deleted=0 ");
                    // iType 0 counts rules of billing types 0, 2 and 3, and iType 1 counts type 4.
                    // Any other value counts every rule.
                    if (iType == 0)
                    {
                        // The billing types are compared as text values, in quotes.
                        sql.Append("AND RequestBillingType IN ('0','2','3')");
                    }
                    else if (iType == 1)
                    {
                        sql.Append("AND RequestBillingType = '4'");
                    }
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // The function gets resource, engagement and Level and returns a workgroup id;
                // only whether it differs from NULLID matters.
                case "HasResourceMgr":
                    sql.Append("select dbo.F_GetRMManagerWorkgroupId(@ResourceId,@EntityID, @Level)");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        db.AddInParameter(dbCommandWrapper, "@EntityId", DbType.Guid, this.EngagementId);
                        // Level is sent as a string to the function's @Level argument.
                        db.AddInParameter(dbCommandWrapper, "@Level", DbType.String, this.Level);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // The function returns the all-zero id when no manager is
                                    // found, so that value counts as "none".
                                    if (dr.GetGuid(0) != new Guid(NULLID))
                                    {
                                        this.Found = true;
                                    }
                                }
                            }
                        }
                    }
                    break;
                
                // Found becomes true only when the function returns a true bit. False or no row
                // leaves Found unchanged.
                case "IsEngResourceMgr":
                    sql.Append("Select dbo.F_ISEngStaffResMgr(@ResourceId,@EngagementID)");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        db.AddInParameter(dbCommandWrapper, "@EngagementID", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    if (dr.GetBoolean(0))
                                    {
                                        this.Found = true;
                                    }
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the engagement has an undeleted task of the kind iType
                // selects.
                case "CheckTask":
                    // iType 0 means fixed-fee tasks, 1 means all tasks and 2 means non-fixed-fee
                    // tasks. Any other value leaves sql empty.
                    if (iType == 0)
                    {
                        // FixedFee is compared with the text '1' here and '0' in the iType 2
                        // branch.
                        sql.Append("SELECT Top 1 1 From Tasks WHERE FixedFee='1' AND EngagementId =@EngagementId AND Deleted=0");
                    }
                    else if (iType == 1)
                    {
                        sql.Append("SELECT Top 1 1 From Tasks WHERE EngagementId =@EngagementId AND Deleted=0");
                    }
                    else if (iType == 2)
                    {
                        sql.Append("SELECT Top 1 1 From Tasks WHERE FixedFee='0' AND EngagementId =@EngagementId AND Deleted=0");
                    }

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The engagement parameter is added whatever iType is, because every text
                        // built above uses it.
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                case "CheckTaskByFixedFeeId":
                    // Any use of the fee or its items counts: billing rules, tasks, recognized
                    // revenue or billing.
                    sql.Append(" SELECT FixedFeeId FROM	EngRequestBillingRule  WITH (NOLOCK) WHERE deleted=0 AND FixedFeeId=@FixedFeeId ");
                    sql.Append(" UNION ");
                    sql.Append("SELECT FixedFeeId FROM	EngRequestBillingRule  WITH (NOLOCK) WHERE deleted=0 AND ");
                    sql.Append("EXISTS(SELECT * FROM FixedFeeSchedule  WITH (NOLOCK) WHERE EngRequestBillingRule.FixedFeeId = FixedFeeSchedule.FixedFeeId AND ");
                    sql.Append("	ParentFixedFeeId=@FixedFeeId AND ScheduleItem = 1 AND Deleted=0) ");
                    sql.Append("UNION  ");
                    // Tasks are checked the same way, first on the fee itself and then on its
                    // items.
                    sql.Append("SELECT FixedFeeId FROM Tasks  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId ");
                    sql.Append("UNION  ");
                    sql.Append("SELECT FixedFeeId From Tasks  WITH (NOLOCK) WHERE Deleted=0 AND  ");
                    sql.Append("EXISTS(SELECT * FROM FixedFeeSchedule  WITH (NOLOCK) WHERE  Tasks.FixedFeeId = FixedFeeSchedule.FixedFeeId AND ");
                    sql.Append("	ParentFixedFeeId=@FixedFeeId AND ScheduleItem = 1 AND Deleted=0) ");
                    sql.Append("UNION ");
                    // The last four branches repeat the recognized and billed tests, for the fee
                    // and then for its items.
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId AND RevRec IS NOT NULL ");
                    sql.Append("UNION ");
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE deleted=0 AND ParentFixedFeeId=@FixedFeeId AND ScheduleItem = 1 AND Deleted=0 AND RevRec IS NOT NULL ");
                    sql.Append("UNION ");
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId AND Billed = 1 ");
                    sql.Append("UNION ");
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE deleted=0 AND ParentFixedFeeId=@FixedFeeId AND ScheduleItem = 1 AND Deleted=0 AND Billed = 1 ");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // One @FixedFeeId parameter serves all eight placeholders in the text.
                        db.AddInParameter(dbCommandWrapper, "@FixedFeeId", DbType.Guid, this.FixedFeeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Same checks as CheckTaskByFixedFeeId, but only on the fee itself; its schedule
                // items are not looked at.
                case "CheckFixedFeeItemIsUsed":
                    sql.Append(" SELECT FixedFeeId FROM	EngRequestBillingRule  WITH (NOLOCK) WHERE deleted=0 AND FixedFeeId=@FixedFeeId ");

                    sql.Append("UNION  ");
                    sql.Append("SELECT FixedFeeId FROM Tasks  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId ");
                    sql.Append("UNION  ");
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId AND RevRec IS NOT NULL ");
                    sql.Append("UNION ");
                    sql.Append("SELECT FixedFeeId FROM FixedFeeSchedule  WITH (NOLOCK) WHERE Deleted=0 AND FixedFeeId = @FixedFeeId AND Billed = 1 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@FixedFeeId", DbType.Guid, this.FixedFeeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the engagement or one of its split engagements has an
                // undeleted invoice with status 'P2A'.
                case "HasP2AInvoice":
                    sql.Append("SELECT I.Deleted FROM Invoice I WITH (NOLOCK), Engagement E WITH (NOLOCK) ");
                    // The engagement and its split engagements, found through MainEngagementId,
                    // are both searched.
                    sql.Append("WHERE (E.EngagementId = @engagementId OR E.MainEngagementId = @engagementId1) ");
                    sql.Append("AND I.EngagementId = E.EngagementId AND I.Deleted = 0 ");
                    // Status is compared in upper case, so 'p2a' also matches.
                    sql.Append("AND UPPER(Status) = 'P2A'");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);
                        // The same id is bound twice, once for the engagement itself and once for
                        // split engagements.
                        db.AddInParameter(dbCommandWrapper, "@engagementId1", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                case "UpdateRequestTime":
                    // The connection is opened here and set on the command, and it is closed when
                    // the block ends.
                    using (SqlConnection cn = (SqlConnection)db.CreateConnection())
                    {
                        cn.Open();

                        using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db,
                                                                "TI_UpdateRequestTime"))
                        {
                            // The command is tied to the connection opened above, so the procedure
                            // runs on that connection.
                            dbCommandWrapper.Connection = cn;

                            // The procedure gets only the engagement and resource; what it changes
                            // is decided inside TI_UpdateRequestTime.
                            db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                            db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                            if (dbCommandWrapper != null)
                            {
                                db.ExecuteNonQuery(dbCommandWrapper);
                                // Found is set after the call returns without throwing; it does
                                // not reflect rows changed.
                                this.Found = true;
                            }
                        }

                        // Close is called before the using block disposes the connection;
                        // disposing would close it anyway.
                        cn.Close();
                    }
                    break;

                // Calls AmIDelegate on a connection opened here. Found becomes true when the
                // procedure returns any row.
                case "CheckDelegate":
                    using (SqlConnection cn = (SqlConnection)db.CreateConnection())
                    {
                        cn.Open();

                        using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db, "AmIDelegate"))
                        {
                            dbCommandWrapper.Connection = cn;

                            // Type is passed as the @type string, the same property
                            // IsBudgetUsedProduct compares with "0" and "1".
                            db.AddInParameter(dbCommandWrapper, "@type", DbType.String, this.Type);
                            // Aid, ApproverId and OriginalApproverid are guid strings. new Guid
                            // throws if any one of them is null or badly formed.
                            db.AddInParameter(dbCommandWrapper, "@resourceId", DbType.Guid, new Guid(this.Aid));
                            db.AddInParameter(dbCommandWrapper, "@approverId", DbType.Guid,
                                              new Guid(this.ApproverId));
                            db.AddInParameter(dbCommandWrapper, "@originalApproverid", DbType.Guid,
                                              new Guid(this.OriginalApproverid));

                            // This case reads without the null test on the command that most other
                            // cases use.
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }

                        cn.Close();
                    }
                    break;

                // Found becomes true when the resource is licensed, undeleted and has at least one
                // current workgroup membership.
                case "IsResourceUnassigned":
                    sql.Append("SELECT R.ResourceId FROM Resources R  WITH (NOLOCK), WorkGroupMember WM  WITH (NOLOCK) ");
                    // The comma join with R.ResourceId = WM.ResourceId acts as an inner join, so a
                    // resource with no current membership gives no row.
                    sql.Append(" WHERE R.ResourceId = @resourceId AND WM.Historical = 0 AND R.Licensed = 1");
                    sql.Append(" AND R.ResourceId=WM.ResourceId AND R.Deleted=0");

                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@resourceId", DbType.Guid, this.ResourceId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Runs the CheckQuickPlankEngagementMandatory procedure and copies the 'result'
                // column of its first row into Found.
                case "CheckQuickPlankEngagementMandatory":
                    using (SqlConnection cn = (SqlConnection)db.CreateConnection())
                    {
                        cn.Open();

                        using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db, "CheckQuickPlankEngagementMandatory"))
                        {
                            dbCommandWrapper.Connection = cn;
                            db.AddInParameter(dbCommandWrapper, "@engagementId", DbType.Guid, this.EngagementId);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    Found = dr.GetBoolean("result");
                                }
                            }
                        }
                        cn.Close();
                    }
                    break;

                // Runs ValidateBillingRole with the engagement and the QuickProjectXML text. Found
                // becomes true when the procedure returns any row.
                case "ValidateBillingRole":
                    using (SqlConnection cn = (SqlConnection)db.CreateConnection())
                    {
                        cn.Open();

                        using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db, "ValidateBillingRole"))
                        {
                            dbCommandWrapper.Connection = cn;
                            db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                            // The XML is passed as a plain string, and the procedure parses it.
                            db.AddInParameter(dbCommandWrapper, "@STRXML", DbType.String, this.QuickProjectXML);

                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                        cn.Close();
                    }
                    break;

                // Reads the description of the resource request type whose code is in Level. No
                // row leaves ReturnString unchanged.
                case "GetResourceRequestType":
                    sql.Append("Select Description from ResourceRequestType WITH (NOLOCK) where Code=@Level");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@Level", DbType.String, this.Level);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.ReturnString = dr.GetString("Description");
                                }
                            }
                        }
                    }
                    break;

                // Runs FixedFee_GetTotals and passes the first row to LoadFixedFeeEntityTotals. No
                // row loads nothing.
                case "GetEngagementFixedFeeTotals":
                    using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db, "FixedFee_GetTotals"))
                    {
                        db.AddInParameter(dbCommandWrapper, "@FixedFeeId", DbType.Guid, this.FixedFeeId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.LoadFixedFeeEntityTotals(dr);
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the resource has access to the customer; the null
                // arguments are passed on to the function as they are.
                case "ValidateManagerAccess":

                    // SELECT 1 WHERE returns a row only when the function gives 0x1, so access is
                    // tested by whether a row exists.
                    sql.Append("SELECT 1 WHERE dbo.F_AccessCheckForResource(@resourceId, @customerId, NULL, NULL) = 0x1 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@resourceId", DbType.Guid, this.ResourceId);
                        db.AddInParameter(dbCommandWrapper, "@customerId", DbType.Guid, this.CustomerId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;
                    // Found becomes true when the engagement has any expense with ApprovalStatus
                    // 'S'.
                    case "CheckPendingExpense":
                    sql.Append("Select TOP 1 1 From Expense WITH (NOLOCK)  Where EngagementId=@EngagementId and ApprovalStatus='S' ");
                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The value is bound from EngagementId without this., which is the same
                        // property.
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (var dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found reports whether the engagement's RevRec column holds a value.
                case "CheckIfRecognized":
                    sql.Append("SELECT RevRec FROM Engagement  WITH (NOLOCK) WHERE EngagementId = @EngagementId");
                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            // RevRec being NULL, or the engagement not existing, both give Found
                            // false.
                            var result = db.ExecuteScalar(dbCommandWrapper);
                            // ExecuteScalar gives null for no row and DBNull for a NULL column,
                            // and both are tested.
                            Found = !(result == null || result.Equals(DBNull.Value));
                        }
                    }
                    break;

                case "CheckDuplicateSLA":
                    // Deleted SLAs are never counted as duplicates.
                    sql.Append("Select top 1 1 from EngagementSLA Where deleted = 0 And EngagementId = @EngagementId And ProductId = @ProductId ");
                    // Every optional filter is paired with its parameter below under the same
                    // test, and an empty value is matched as NULL or blank. For example, an empty
                    // RequestType matches rows with RequestType NULL or ''.
                    if (this.PriorityId == Guid.Empty)
                    {
                        sql.Append(" And Priority is null ");
                    }
                    else
                    {
                        sql.Append(" And Priority = @PriorityId ");
                    }
                    if (this.RequestType == string.Empty)
                    {
                        sql.Append(" And ISNULL(RequestType,'')='' ");
                    }
                    else
                    {
                        sql.Append(" And RequestType = @RequestType ");
                    }
                    // When EngagementSLAId is set, the row being edited is left out, so it does
                    // not count as its own duplicate.
                    if (this.EngagementSLAId != Guid.Empty)
                    {
                        sql.Append(" And  EngagementSLA<>@EngagementSLAId ");
                    }
                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        // The base filters always need these two parameters; the optional ones
                        // follow under the same tests that built the text.
                        db.AddInParameter(dbCommandWrapper, "@ProductId", DbType.Guid, this.ProductId);

                        if (this.PriorityId != Guid.Empty)
                            db.AddInParameter(dbCommandWrapper, "@PriorityId", DbType.Guid, this.PriorityId);

                        if (this.RequestType != string.Empty)
                            db.AddInParameter(dbCommandWrapper, "@RequestType", DbType.String, this.RequestType);

                        if (this.EngagementSLAId != Guid.Empty)
                            db.AddInParameter(dbCommandWrapper, "@EngagementSLAId", DbType.Guid, this.EngagementSLAId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }

                    break;

                // Found becomes true when a matching rate row already exists on the engagement.
                case "CheckDuplicateBillingRates":

                    // A ResourceId selects the resource-rate table and a BillingRoleId alone
                    // selects the role-rate table. If both are empty sql stays empty.
                    if (this.ResourceId != Guid.Empty)
                    {
                        sql.Append("Select TOP 1 1 From EngagementResourceRates WITH (NOLOCK) Where EngagementId = @EngagementId And ResourceId = @ResourceId ");
                        // With a resource but no billing role, only rows whose BillingRoleId is
                        // NULL match, so a role-specific rate is not seen as a duplicate.
                        if (this.BillingRoleId != Guid.Empty)
                        {
                            sql.Append(" And BillingRoleId = @BillingRoleId");
                        }
                        else
                        {
                            sql.Append(" And BillingRoleId Is Null");
                        }
                    }
                    else if (this.BillingRoleId != Guid.Empty)
                    {
                        sql.Append("Select TOP 1 1 From EngagementBillingRates WITH (NOLOCK) Where EngagementId = @EngagementId And BillingRoleId = @BillingRoleId ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The engagement parameter is always added, because both texts filter on
                        // @EngagementId.
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);

                        if (this.ResourceId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                            if (this.BillingRoleId != Guid.Empty)
                            {
                                db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                            }
                        }
                        else if (this.BillingRoleId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                        }


                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }

                    break;

                // Found becomes true when support time for this SLA's requests has been
                // pre-invoiced on requests whose billing type is 2.
                case "HasSLAInvoiced":
                    sql.Append("SELECT TOP 1 PIST.InvoiceId FROM PreInvoicedSupportTime PIST WITH (NOLOCK), EngagementSLA E WITH (NOLOCK), Request R WITH (NOLOCK) ");
                    sql.Append(" WHERE E.EngagementSLA=@EngagementSLA AND R.EngagementId=E.EngagementId AND PIST.EngagementId=E.EngagementId ");
                    // A NULL request type or priority on the SLA matches any request, so a broad
                    // SLA covers all the engagement's requests of its product.
                    sql.Append(" AND (E.RequestType = R.RequestType OR E.RequestType IS NULL) ");
                    sql.Append(" AND E.ProductId = R.Product AND (E.Priority = R.RequestPriority OR E.Priority IS NULL) ");
                    sql.Append(" AND PIST.InvoiceId IS NOT NULL AND DBO.F_GetRequestBillingType(R.RequestType, R.EngagementId) = 2 ");
                    sql.Append(" AND PIST.RequestId=R.RequestId ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // EngagementSLAId is bound as @EngagementSLA, the SLA row's id column.
                        db.AddInParameter(dbCommandWrapper, "@EngagementSLA", DbType.Guid, this.EngagementSLAId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }

                    break;

                // Engagement-wide version of HasSLAInvoiced: any pre-invoiced support time of
                // billing type 2 for the engagement counts.
                case "HasEngagementInvoiced":
                    sql.Append("SELECT TOP 1 PIST.InvoiceId FROM PreInvoicedSupportTime PIST WITH (NOLOCK), Engagement E WITH (NOLOCK), Request R WITH (NOLOCK) ");
                    sql.Append(" WHERE E.EngagementId=@EngagementId AND R.EngagementId=E.EngagementId AND PIST.EngagementId=E.EngagementId ");
                    sql.Append(" AND PIST.InvoiceId IS NOT NULL AND DBO.F_GetRequestBillingType(R.RequestType, R.EngagementId) = 2 ");
                    sql.Append(" AND PIST.RequestId=R.RequestId ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }

                    break;

                case "GetRequestSLAId":
                    // The four branches cover each mix of a set or empty PriorityId and
                    // RequestType. Empty filters are left out rather than matched as NULL.
                    if (PriorityId != Guid.Empty && this.RequestType != string.Empty)
                    {
                        sql.Append("SELECT EngagementSLA FROM EngagementSLA WITH (NOLOCK) WHERE EngagementId= @EngagementId AND ProductId = @ProductId ");
                        // ISNULL lets a stored NULL request type compare as '', so the compare
                        // never hits NULL.
                        sql.Append(" AND Priority = @PriorityId AND ISNULL(RequestType,'') = @RequestType AND Deleted = 0 ");
                    }
                    else if (PriorityId != Guid.Empty)
                    {
                        sql.Append("SELECT EngagementSLA FROM EngagementSLA WITH (NOLOCK) WHERE EngagementId= @EngagementId AND ProductId = @ProductId ");
                        sql.Append(" AND Priority = @PriorityId AND Deleted = 0 ");
                    }
                    else if (this.RequestType != string.Empty)
                    {
                        sql.Append("SELECT EngagementSLA FROM EngagementSLA WITH (NOLOCK) WHERE EngagementId= @EngagementId AND ProductId = @ProductId ");
                        sql.Append(" AND ISNULL(RequestType,'') = @RequestType AND Deleted = 0 ");
                    }
                    else
                    {
                        sql.Append("SELECT EngagementSLA FROM EngagementSLA WITH (NOLOCK) WHERE EngagementId= @EngagementId AND ProductId = @ProductId ");
                        sql.Append(" AND Deleted = 0 ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        // EngagementId and ProductId are bound in every branch, because every text
                        // filters on both.
                        db.AddInParameter(dbCommandWrapper, "@ProductId", DbType.Guid, this.ProductId);

                        if (PriorityId != Guid.Empty && this.RequestType != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@PriorityId", DbType.Guid, this.PriorityId);
                            db.AddInParameter(dbCommandWrapper, "@RequestType", DbType.String, this.RequestType);
                        }
                        else if (PriorityId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@PriorityId", DbType.Guid, this.PriorityId);
                        }
                        else if (this.RequestType != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@RequestType", DbType.String, this.RequestType);
                        }

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // The rows are counted rather than stopped at the first one, so
                                // that "several matches" can be told apart from "one match".
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // Each row overwrites ReturnString, so after the loop it holds
                                    // the last row's id. The counts below then replace it with
                                    // "-11" for several rows or "-10" for none, so callers get
                                    // exactly one id or one of those two codes.
                                    this.ReturnString = dr.GetNullableGuid("EngagementSLA").ToString();

                                }
                                // The order of the tests matters little: one row keeps the id,
                                // several give "-11", none give "-10".
                                if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                                else if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                            }
                        }
                    }

                    break;

                case "GetBillingRateId":
                    // With a ResourceId, one of four resource-rate texts is chosen by which of
                    // office and role are set. For example, office set and role empty uses the
                    // office-only text.
                    if (this.ResourceId != Guid.Empty)
                    {
                        if (this.BillingOfficeId != Guid.Empty && this.BillingRoleId != Guid.Empty)
                        {
                            sql.Append("SELECT ResourceRateID FROM EngagementResourceRates WITH (NOLOCK) WHERE EngagementId=@EngagementId AND BillingOfficeId = @BillingOfficeId AND BillingRoleId = @BillingRoleId AND ResourceId = @ResourceId ");
                        }
                        else if (this.BillingOfficeId != Guid.Empty)
                        {
                            sql.Append("SELECT ResourceRateID FROM EngagementResourceRates WITH (NOLOCK) WHERE EngagementId=@EngagementId AND BillingOfficeId = @BillingOfficeId AND  ResourceId = @ResourceId ");
                        }
                        else if (this.BillingRoleId != Guid.Empty)
                        {
                            sql.Append("SELECT ResourceRateID FROM EngagementResourceRates WITH (NOLOCK) WHERE EngagementId=@EngagementId AND BillingRoleId = @BillingRoleId AND ResourceId = @ResourceId ");
                        }
                        else
                        {
                            sql.Append("SELECT ResourceRateID FROM EngagementResourceRates WITH (NOLOCK) WHERE EngagementId=@EngagementId AND ResourceId = @ResourceId ");
                        }
                    }
                    else if (this.BillingOfficeId != Guid.Empty && this.BillingRoleId != Guid.Empty)
                    {
                        // With no ResourceId, only the pair of office and role selects an
                        // engagement billing rate. Any other mix leaves sql empty, and the
                        // parameters added below must match whichever text was built.
                        sql.Append("SELECT BillingRateID FROM EngagementBillingRates WITH (NOLOCK) WHERE EngagementId=@EngagementId AND BillingOfficeId = @BillingOfficeId AND BillingRoleId = @BillingRoleId ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // Each parameter added here must match a placeholder in the text chosen
                        // above. The if/else chain repeats the one that built the query, so both
                        // must change together.
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);

                        if (this.ResourceId != Guid.Empty)
                        {
                            if (this.BillingOfficeId != Guid.Empty && this.BillingRoleId != Guid.Empty)
                            {
                                db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid,
                                                  this.BillingOfficeId);
                                db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                                db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);

                            }
                            else if (this.BillingOfficeId != Guid.Empty)
                            {
                                db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid,
                                                  this.BillingOfficeId);
                                db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                            }
                            else if (this.BillingRoleId != Guid.Empty)
                            {
                                db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                                db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                            }
                            else
                            {
                                db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                            }
                        }
                        else if (this.BillingOfficeId != Guid.Empty && this.BillingRoleId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                            db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                        }


                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // Same counting rule as GetRequestSLAId: one row leaves its id in
                                // ReturnString, several give "-11", none give "-10".
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // Column 0 is the only selected column, ResourceRateID or
                                    // BillingRateID, depending on the branch.
                                    this.ReturnString = dr.GetGuid(0).ToString();

                                }
                                if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                                else if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                            }
                        }
                    }

                    break;

                case "GetBillingRateHistoryId":

                    // RateStartDate is compared for exact equality, so EffectiveDate must carry
                    // the same time part as the stored value. A different time of day finds no row
                    // and gives "-10".
                    sql.Append("SELECT BillingRatesEffectiveDatesID FROM BillingRatesEffectiveDates WITH (NOLOCK) WHERE BillingRateID=@BillingRateId AND RateStartDate = @EffectiveDate ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // BillingRateId is the rate whose history is searched; it is not checked
                        // against any engagement here.
                        db.AddInParameter(dbCommandWrapper, "@BillingRateId", DbType.Guid, this.BillingRateId);
                        db.AddInParameter(dbCommandWrapper, "@EffectiveDate", DbType.DateTime, this.EffectiveDate);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;

                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // Every matching row overwrites ReturnString before the count
                                    // test decides the final value.
                                    this.ReturnString = dr.GetGuid(0).ToString();

                                }
                                if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                                else if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                            }
                        }
                    }

                    break;

                // Looks up the request processing rule for the engagement and request type. For
                // example, an empty RequestType matches rules whose type is NULL or blank.
                case "GetRequestProcessingRuleId":
                    sql.Append("SELECT EngRequestBillingRuleId FROM EngRequestBillingRule WITH (NOLOCK) WHERE EngagementId = @EngagementId AND ISNULL(RequestType,'') = @RequestType ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        // RequestType is always bound, even when empty; ISNULL in the text makes
                        // that match NULL types.
                        db.AddInParameter(dbCommandWrapper, "@RequestType", DbType.String, this.RequestType);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // GetNullableGuid may return null, and ToString on that gives
                                    // an empty string, so a NULL id becomes "".
                                    this.ReturnString = dr.GetNullableGuid("EngRequestBillingRuleId").ToString();

                                }
                                if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                                else if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                            }
                        }
                    }
                    break;

                // The four texts share the engagement, role and date filters and differ only in
                // the optional resource and function filters.
                case "GetProjectedResourceId":
                    if (this.ResourceId != Guid.Empty && this.FunctionId != Guid.Empty)
                    {
                        sql.Append("SELECT projectedresourceid ");
                        sql.Append("FROM   projectedresources WITH (NOLOCK) ");
                        sql.Append("WHERE  engagementid = @EngagementId ");
                        sql.Append("       AND billingroleid = @BillingRoleId ");
                        // Start and finish dates must match exactly, time part included.
                        sql.Append("       AND startdate = @StartDate ");
                        sql.Append("       AND finishdate = @FinishDate ");
                        sql.Append("       AND resourceid = @ResourceId ");
                        sql.Append("       AND functionid = @FunctionId");
                    }
                    else if (this.ResourceId != Guid.Empty)
                    {
                        sql.Append("SELECT projectedresourceid ");
                        sql.Append("FROM   projectedresources WITH (NOLOCK) ");
                        sql.Append("WHERE  engagementid = @EngagementId ");
                        sql.Append("       AND billingroleid = @BillingRoleId ");
                        sql.Append("       AND startdate = @StartDate ");
                        sql.Append("       AND finishdate = @FinishDate ");
                        sql.Append("       AND resourceid = @ResourceId");
                    }
                    else if (this.FunctionId != Guid.Empty)
                    {
                        sql.Append("SELECT projectedresourceid ");
                        sql.Append("FROM   projectedresources WITH (NOLOCK) ");
                        sql.Append("WHERE  engagementid = @EngagementId ");
                        sql.Append("       AND billingroleid = @BillingRoleId ");
                        sql.Append("       AND startdate = @StartDate ");
                        sql.Append("       AND finishdate = @FinishDate ");
                        sql.Append("       AND functionid = @FunctionId");
                    }
                    else
                    {
                        sql.Append("SELECT projectedresourceid ");
                        sql.Append("FROM   projectedresources WITH (NOLOCK) ");
                        sql.Append("WHERE  engagementid = @EngagementId ");
                        sql.Append("       AND billingroleid = @BillingRoleId ");
                        sql.Append("       AND startdate = @StartDate ");
                        sql.Append("       AND finishdate = @FinishDate");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);
                        db.AddInParameter(dbCommandWrapper, "@StartDate", DbType.DateTime, this.StartDate);
                        // Both dates are always bound because every text uses them.
                        db.AddInParameter(dbCommandWrapper, "@FinishDate", DbType.DateTime, this.FinishDate);

                        if (this.ResourceId != Guid.Empty && this.FunctionId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                            db.AddInParameter(dbCommandWrapper, "@FunctionId", DbType.Guid, this.FunctionId);
                        }
                        else if (this.ResourceId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        }
                        else if (this.FunctionId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@FunctionId", DbType.Guid, this.FunctionId);
                        }


                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("projectedresourceid").ToString();

                                }
                                // Here the no-row test comes first, but the outcome matches the
                                // other lookups: "-10" for none, "-11" for several.
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Finds the split engagement that the main engagement in EngagementId uses for
                // CustomerId; "-10" means no split rule.
                case "GetSplitEngagementId":
                    sql.Append("SELECT splitengagementid ");
                    sql.Append("FROM   splitbillingrule WITH (NOLOCK) ");
                    sql.Append("WHERE  mainengagementid = @EngagementId ");
                    sql.Append("       AND customerid = @CustomerId");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        // CustomerId picks which split rule of the engagement applies.
                        db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("splitengagementid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                case "GetFixedFeeId":
                    // UserDefinedID is tried first. The match on deliverable, amount and date is
                    // used only when UserDefinedID is empty and both deliverable and date are set.
                    if (this.UserDefinedID != string.Empty)
                    {
                        sql.Append("SELECT fixedfeeid ");
                        sql.Append("FROM   fixedfeeschedule WITH (NOLOCK) ");
                        sql.Append("WHERE  engagementid = @EngagementId  ");
                        sql.Append("       AND userdefinedfixedfeeid = @UserDefinedFixedFeeID ");
                        sql.Append("       AND scheduleitem = CAST(0 AS BIT) ");
                        sql.Append("       AND deleted = CAST(0 AS BIT) ");
                    }
                    else if (this.Deliverable != string.Empty && this.BillingDate != DateTime.MinValue)
                    {
                        sql.Append("SELECT fixedfeeid ");
                        sql.Append("FROM   fixedfeeschedule WITH (NOLOCK) ");
                        sql.Append("WHERE  engagementid = @EngagementId ");
                        sql.Append("       AND scheduleitem = CAST(0 AS BIT) ");
                        sql.Append("       AND deliverable = @Deliverable ");
                        // BillingAmount is matched exactly, so a value that differs even in its
                        // fractional part finds no row.
                        sql.Append("       AND billingamount = @BillingAmount ");
                        sql.Append("       AND billingdate = @BillingDate ");
                        sql.Append("       AND deleted = CAST(0 AS BIT) ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The engagement is always bound. If neither branch built text, the
                        // command text is empty.
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);

                        if (this.UserDefinedID != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@UserDefinedFixedFeeID", DbType.String,
                                              this.UserDefinedID);
                        }
                        else if (this.Deliverable != string.Empty && this.BillingDate != DateTime.MinValue)
                        {
                            db.AddInParameter(dbCommandWrapper, "@Deliverable", DbType.String, this.Deliverable);
                            db.AddInParameter(dbCommandWrapper, "@BillingAmount", DbType.Decimal, this.BillingAmount);
                            db.AddInParameter(dbCommandWrapper, "@BillingDate", DbType.DateTime, this.BillingDate);
                        }


                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // A fee found by its user-defined id is still limited to
                                    // non-item rows of this engagement.
                                    this.ReturnString = dr.GetNullableGuid("fixedfeeid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Finds an undeleted work code category by user-defined id or, failing that, by
                // name. The user-defined id wins when both are set.
                case "GetWorkCodeCategoryId":
                    if (this.UserDefinedID != string.Empty)
                    {
                        sql.Append("SELECT WorkCodeCategoryId ");
                        sql.Append("FROM   WorkCodeCategories WITH (NOLOCK) ");
                        sql.Append("WHERE  UserDefinedWorkCategoryID = @UserDefinedWorkCategoryID ");
                        sql.Append("       AND Deleted = CAST(0 AS BIT) ");
                    }
                    else if (this.Name != string.Empty)
                    {
                        sql.Append("SELECT WorkCodeCategoryId ");
                        sql.Append("FROM   WorkCodeCategories WITH (NOLOCK) ");
                        sql.Append("WHERE  Name = @Name ");
                        sql.Append("       AND Deleted = CAST(0 AS BIT) ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // No engagement parameter here; categories are looked up globally.
                        if (this.UserDefinedID != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@UserDefinedWorkCategoryID", DbType.String,
                                              this.UserDefinedID);
                        }
                        else if (this.Name != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@Name", DbType.String, this.Name);
                        }

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // With several undeleted categories of the same name, "-11"
                                    // tells the caller the name is ambiguous.
                                    this.ReturnString = dr.GetNullableGuid("WorkCodeCategoryId").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                case "GetWorkCodeId":
                    // Both branches need a WorkCodeCategoryId. The parameters below are added
                    // under looser tests, so their conditions are not the same as the ones that
                    // build the text.
                    if (this.UserDefinedID != string.Empty && this.WorkCodeCategoryId != Guid.Empty)
                    {
                        sql.Append("SELECT WorkCodeId ");
                        sql.Append("FROM   WorkCodes WITH (NOLOCK) ");
                        sql.Append("WHERE  WorkCodeCategoryId = @WorkCodeCategoryId ");
                        sql.Append("       AND UserDefinedWorkCodeID = @UserDefinedWorkCodeID ");
                        sql.Append("       AND Deleted = CAST(0 AS BIT) ");
                    }
                    else if (this.Name != string.Empty && this.WorkCodeCategoryId != Guid.Empty)
                    {
                        sql.Append("SELECT WorkCodeId ");
                        sql.Append("FROM   WorkCodes WITH (NOLOCK) ");
                        sql.Append("WHERE  WorkCodeCategoryId = @WorkCodeCategoryId ");
                        sql.Append("       AND Name = @Name ");
                        sql.Append("       AND Deleted = CAST(0 AS BIT) ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {

                        // WorkCodeCategoryId is bound whenever it is set, which covers both text
                        // branches.
                        if (this.WorkCodeCategoryId != Guid.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@WorkCodeCategoryId", DbType.Guid,
                                              this.WorkCodeCategoryId);
                        }


                        // For example, UserDefinedID set with an empty category builds no text,
                        // yet @UserDefinedWorkCodeID is still bound.
                        if (this.UserDefinedID != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@UserDefinedWorkCodeID", DbType.String,
                                              this.UserDefinedID);
                        }
                        else if (this.Name != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@Name", DbType.String, this.Name);
                        }

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // Work codes are looked up within one category, so the same
                                    // name in another category does not count.
                                    this.ReturnString = dr.GetNullableGuid("WorkCodeId").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Finds a schedule item under a parent fee, by user-defined id or by deliverable,
                // amount and date.
                case "GetFixedFeeItemId":
                    if (this.UserDefinedID != string.Empty)
                    {
                        sql.Append("SELECT fixedfeeid ");
                        sql.Append("FROM   fixedfeeschedule WITH (NOLOCK) ");
                        // No ScheduleItem filter is applied here; any undeleted row whose parent
                        // is the fee matches.
                        sql.Append("WHERE  ParentFixedFeeId = @ParentFixedFeeId  ");
                        sql.Append("       AND userdefinedfixedfeeid = @UserDefinedFixedFeeID ");
                        sql.Append("       AND deleted = CAST(0 AS BIT) ");
                    }
                    else if (this.Deliverable != string.Empty && this.BillingDate != DateTime.MinValue)
                    {
                        sql.Append("SELECT fixedfeeid ");
                        sql.Append("FROM   fixedfeeschedule WITH (NOLOCK) ");
                        sql.Append("WHERE  ParentFixedFeeId = @ParentFixedFeeId ");
                        sql.Append("       AND deliverable = @Deliverable ");
                        sql.Append("       AND billingamount = @BillingAmount ");
                        sql.Append("       AND billingdate = @BillingDate ");
                        sql.Append("       AND deleted = CAST(0 AS BIT) ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The parent id comes from FixedFeeId, so this finds a child item under
                        // that fixed fee.
                        db.AddInParameter(dbCommandWrapper, "@ParentFixedFeeId", DbType.Guid, this.FixedFeeId);

                        if (this.UserDefinedID != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@UserDefinedFixedFeeID", DbType.String,
                                              this.UserDefinedID);
                        }
                        else if (this.Deliverable != string.Empty && this.BillingDate != DateTime.MinValue)
                        {
                            db.AddInParameter(dbCommandWrapper, "@Deliverable", DbType.String, this.Deliverable);
                            db.AddInParameter(dbCommandWrapper, "@BillingAmount", DbType.Decimal, this.BillingAmount);
                            // BillingDate is bound as DateTime and compared exactly, time part
                            // included.
                            db.AddInParameter(dbCommandWrapper, "@BillingDate", DbType.DateTime, this.BillingDate);
                        }


                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // Each matching child overwrites ReturnString before the count
                                    // decides the final value.
                                    this.ReturnString = dr.GetNullableGuid("fixedfeeid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                case "GetParentBillingAmount":
                    // Reads the billing amount of a top-level fixed fee into ReturnString as text.
                    sql.Append("SELECT billingamount ");
                    sql.Append("FROM   fixedfeeschedule (NOLOCK) ");
                    // Only rows whose parent is the all-zero guid are matched, so ids of child
                    // schedule items give "-10".
                    sql.Append("WHERE  parentfixedfeeid = '{00000000-0000-0000-0000-000000000000}' ");
                    sql.Append("       AND deleted = CAST(0 AS BIT) ");
                    sql.Append("       AND fixedfeeid = @FixedFeeId ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // FixedFeeId must be the top-level fee itself.
                        db.AddInParameter(dbCommandWrapper, "@FixedFeeId", DbType.Guid, this.FixedFeeId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    // Unlike the id lookups, only "none" is coded here. Several
                                    // rows are not flagged, and the last amount read wins.
                                    this.ReturnString = dr.GetNullableDecimal("billingamount").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                            }
                        }
                    }

                    break;

                // Reads the resource's name, with AlternateName added after a dash when it is not
                // blank.
                case "GetResourceNameByResourceId":
                    // Deleted resources are not filtered, so a deleted resource's name is still
                    // returned.
                    sql.Append("SELECT Name, AlternateName FROM Resources WHERE ResourceId =@ResourceId ");
                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    // AlternateName is added after a dash when it is not blank,
                                    // for example "Name-Alt".
                                    if (dr.GetString("AlternateName") != "")
                                        this.ReturnString = dr.GetString("Name") + "-" + dr.GetString("AlternateName");
                                    else
                                        this.ReturnString = dr.GetString("Name");
                                }
                            }
                        }
                    }
                    break;

                // Finds the engagement that owns an undeleted fixed fee, as a string, with the
                // usual "-10" and "-11" codes.
                case "GetEngagementByFixedFeeId":
                    sql.Append("SELECT engagementid ");
                    sql.Append("FROM   fixedfeeschedule ");
                    sql.Append("WHERE  fixedfeeid = @FixedFeeId ");
                    // Only the Deleted filter narrows the rows; both fee and item rows can match.
                    sql.Append("       AND deleted = Cast(0 AS BIT)");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@FixedFeeId", DbType.Guid, this.FixedFeeId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("engagementid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Finds an undeleted engagement product by product and date, with "-10" for none
                // and "-11" for several.
                case "GetProductId":
                    sql.Append("SELECT EngagementProductId  ");
                    sql.Append("FROM EngagementProduct WITH (NOLOCK) ");
                    sql.Append("WHERE EngagementId = @EngagementId  ");
                    sql.Append("       AND ProductId = @ProductId ");
                    sql.Append("       AND ProductDate = @ProductDate ");
                    sql.Append("       AND deleted = CAST(0 AS BIT) ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@ProductId", DbType.Guid, this.ProductId);
                        // ProductDate is compared exactly, so a different time part finds no row.
                        db.AddInParameter(dbCommandWrapper, "@ProductDate", DbType.DateTime, this.ProductDate);


                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("EngagementProductId").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Finds an undeleted work location group by user-defined id or by name, the id
                // taking precedence.
                case "GetWorkLocationGroupId":
                    sql.Append("SELECT worklocationgroupid ");
                    sql.Append("FROM   worklocationgroups WITH (NOLOCK) ");
                    // When both UserDefinedID and Name are empty, only deleted = 0 applies, so
                    // every undeleted group counts. With two or more groups the answer is "-11".
                    sql.Append("WHERE  deleted = 0 ");
                    if (this.UserDefinedID != string.Empty)
                    {
                        sql.Append(" AND userdefinedwlgid = @UserDefinedWLGId ");
                    }
                    else if (this.Name != string.Empty)
                    {
                        sql.Append(" AND name = @WorkLocationGroupName ");
                    }

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The parameter chain mirrors the text chain exactly, so each placeholder
                        // has its value.
                        if (this.UserDefinedID != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@UserDefinedWLGId", DbType.String, this.UserDefinedID);
                        }
                        else if (this.Name != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@WorkLocationGroupName", DbType.String, this.Name);
                        }

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("worklocationgroupid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }
                    break;

                // Finds an undeleted location inside WorklocationGroupId, by user-defined id or by
                // name.
                case "GetWorkLocationId":
                    sql.Append("SELECT worklocationid ");
                    sql.Append("FROM   worklocations WITH (NOLOCK) ");
                    sql.Append("WHERE  worklocationgroupid = @WorklocationGroupId ");
                    sql.Append("       AND deleted = 0");
                    // With both empty, every undeleted location in the group counts. A group with
                    // exactly one location then returns that location's id.
                    if (this.UserDefinedID != string.Empty)
                    {
                        sql.Append(" AND userdefinedwlid = @UserDefinedWLId ");
                    }
                    else if (this.Name != string.Empty)
                    {
                        sql.Append(" AND name = @WorkLocationName ");
                    }


                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The group id is always bound, because the base text always filters on
                        // it.
                        db.AddInParameter(dbCommandWrapper, "@WorklocationGroupId", DbType.Guid, this.WorklocationGroupId);
                        if (this.UserDefinedID != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@UserDefinedWLId", DbType.String, this.UserDefinedID);
                        }
                        else if (this.Name != string.Empty)
                        {
                            db.AddInParameter(dbCommandWrapper, "@WorkLocationName", DbType.String, this.Name);
                        }

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("worklocationid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Calls GetBillingRate and reads its @IsOverFlow output. Found becomes true for
                // any non-zero value.
                case "IsBillingRateOverflow":
                    using (SqlConnection cn = (SqlConnection)db.CreateConnection())
                    {
                        cn.Open();
                        using (DbCommand dbCommandWrapper = CPUtilities.GetStoredProcCommand(db, "GetBillingRate"))
                        {
                            dbCommandWrapper.Connection = cn;
                            db.AddInParameter(dbCommandWrapper, "@BillingOfficeId", DbType.Guid, this.BillingOfficeId);
                            db.AddInParameter(dbCommandWrapper, "@billingType", DbType.String, this.BillingType);
                            db.AddInParameter(dbCommandWrapper, "@BillingCurrency", DbType.String, this.Currency);
                            // EffectiveDate is sent as DbType.Date, so its time part is dropped
                            // before the procedure sees it.
                            db.AddInParameter(dbCommandWrapper, "@EffectiveDate", DbType.Date, this.EffectiveDate);
                            db.AddInParameter(dbCommandWrapper, "@CostCenterId", DbType.Guid, this.CostCenterId);
                            db.AddInParameter(dbCommandWrapper, "@Discount", DbType.Decimal, this.Discount);
                            // The output parameter's declared size is 1; its value is read only
                            // after ExecuteNonQuery returns.
                            db.AddOutParameter(dbCommandWrapper, "@IsOverFlow", DbType.Int32, 1);

                            db.ExecuteNonQuery(dbCommandWrapper);
                            // Convert.ToBoolean turns the integer output into true for any
                            // non-zero value and false for 0.
                            this.Found = Convert.ToBoolean(db.GetParameterValue(dbCommandWrapper, "@IsOverFlow"));
                        }
                        cn.Close();
                    }
                    break;

                // Found becomes true when the billing office has any daily rate setup row.
                case "IsBOHasDailyRateSetup":

                    sql.Append("SELECT TOP 1 1 FROM DailyRateSetup WHERE BillingOfficeId=@BillingOfficeId");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // Unlike the other cases, the parameter name here has no @ prefix.
                        db.AddInParameter(dbCommandWrapper, "BillingOfficeId", DbType.Guid, this.BillingOfficeId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the customer exists with AllowEngagement = 1. A missing
                // customer and a disallowed one both leave Found unchanged.
                case "IsCustomerAllowEngagement":

                    sql.Append("select allowEngagement from Customer with (nolock) where CustomerId=@CustomerId and AllowEngagement=1 ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Found becomes true when the role has an engagement rate-history row that is not
                // request-only and not tied to a resource.
                case "CheckDefaultBillingRole":
                    sql.Append("SELECT top 1 1 from BillingRatesEffectiveDates b ");
                    sql.Append("INNER JOIN BillingRole br ON b.BillingRoleID = br.BillingRoleId ");
                    // RequestOnly and ResourceID are not qualified by a table alias; they are
                    // resolved from whichever joined table holds them.
                    sql.Append("WHERE b.EngagementId = @EngagementId and br.BillingRoleId = @BillingRoleId and RequestOnly=0 and ResourceID is null ");
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@BillingRoleId", DbType.Guid, this.BillingRoleId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                case "IsAllowCreateInvoice":

                    sql.Append("SELECT 1 ");
                    sql.Append("FROM   Engagement E WITH (NOLOCK) ");
                    sql.Append("       INNER JOIN EngagementWorkFlow EWF WITH (NOLOCK) ");
                    sql.Append("         ON E.BillingOfficeId = EWF.BillingOfficeId ");
                    sql.Append("            AND E.EngagementStatus = EWF.EngagementStatusCode ");
                    sql.Append("            AND EWF.Unused = 0x0 ");
                    sql.Append("            AND EWF.Billable = 0x1 ");
                    // The first branch covers engagements without split billing. The second covers
                    // main engagements that have split rules. Both require a billable workflow
                    // status, an office the resource can access, and visibility to the resource.
                    sql.Append("       LEFT OUTER JOIN SplitBillingRule SBR WITH (NOLOCK) ");
                    sql.Append("         ON E.EngagementId = SBR.SplitEngagementId ");
                    // FT lists the billing offices the resource can access; joining
                    // E.BillingOfficeId to it keeps only accessible offices.
                    sql.Append("       CROSS APPLY dbo.FT_AccessCheckBillingOffice(@ResourceId,0x0) FT ");
                    sql.Append("WHERE  E.Deleted = 0x0 ");
                    sql.Append("       AND E.Billable = 0x1 ");
                    sql.Append("       AND E.EngagementId = @EngagementId ");
                    // SplitBilling = 0x0 limits this first branch to engagements that do not split
                    // billing.
                    sql.Append("       AND E.SplitBilling = 0x0 ");
                    sql.Append("       AND (E.AvailableToAll = 0x1 ");
                    sql.Append("             OR E.CreatedBy = @ResourceId ");
                    sql.Append("             OR EXISTS (SELECT TOP 1 1 ");
                    sql.Append("                        FROM   EngagementAvailableTo EAT WITH (NOLOCK) ");
                    sql.Append("                        WHERE  EAT.EngagementId = E.EngagementId ");
                    sql.Append("                               AND EAT.ResourceId = @ResourceId)) ");
                    sql.Append("       AND E.BillingOfficeId = FT.BillingOfficeId ");
                    sql.Append("UNION  ");
                    sql.Append("SELECT 1 ");
                    sql.Append("FROM   Engagement E WITH (NOLOCK) ");
                    sql.Append("       INNER JOIN EngagementWorkFlow EWF WITH (NOLOCK) ");
                    sql.Append("         ON E.BillingOfficeId = EWF.BillingOfficeId ");
                    sql.Append("            AND E.EngagementStatus = EWF.EngagementStatusCode ");
                    sql.Append("            AND EWF.Unused = 0x0 ");
                    sql.Append("            AND EWF.Billable = 0x1 ");
                    sql.Append("       CROSS APPLY dbo.FT_AccessCheckBillingOffice(@ResourceId,0x0) FT ");
                    sql.Append("WHERE  E.Deleted = 0x0 ");
                    sql.Append("       AND E.Billable = 0x1 ");
                    sql.Append("       AND E.EngagementId = @EngagementId ");
                    // This branch needs at least one split rule naming the engagement as main.
                    sql.Append("       AND EXISTS (SELECT TOP 1 1 ");
                    sql.Append("                   FROM   SplitBillingRule SBR WITH (NOLOCK) ");
                    sql.Append("                   WHERE  E.EngagementId = SBR.MainEngagementId) ");
                    sql.Append("       AND (E.AvailableToAll = 0x1 ");
                    sql.Append("             OR E.CreatedBy = @ResourceId ");
                    sql.Append("             OR EXISTS (SELECT TOP 1 1 ");
                    sql.Append("                        FROM   EngagementAvailableTo EAT WITH (NOLOCK) ");
                    sql.Append("                        WHERE  EAT.EngagementId = E.EngagementId ");
                    sql.Append("                               AND EAT.ResourceId = @ResourceId)) ");
                    sql.Append("       AND E.BillingOfficeId = FT.BillingOfficeId ");

                    // Convert.ToString(sql) gives the same text as sql.ToString().
                    using (DbCommand dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, Convert.ToString(sql)))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        // One @ResourceId value serves the access function and both visibility
                        // tests in each branch.
                        db.AddInParameter(dbCommandWrapper, "@ResourceId", DbType.Guid, this.ResourceId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr =
                                new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                }
                            }
                        }
                    }
                    break;

                // Finds the split engagement of a fixed fee override for CustomerId, using the
                // usual "-10" and "-11" codes.
                case "GetFFSplitEngagementId":

                    sql.Append(" SELECT  sff.splitengagementid ");
                    sql.Append(" FROM   splitbillfixedfeeoverride sff WITH (NOLOCK) ");
                    sql.Append("        INNER JOIN splitbillingrule sb WITH (NOLOCK) ");
                    sql.Append("          ON sff.splitengagementid = sb.splitengagementid ");
                    // The override is matched by the engagement fixed fee id, and the join
                    // requires a split billing rule for the same split engagement.
                    sql.Append(" WHERE  sff.engagementfixedfeeid = @EngFixedFeeId ");
                    sql.Append("        AND sb.customerid = @CustomerId ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The split lookups count rows like the id lookups: "-10" means none,
                        // "-11" means several.
                        db.AddInParameter(dbCommandWrapper, "@EngFixedFeeId", DbType.Guid, this.EngFixedFeeId);
                        db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("splitengagementid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Product counterpart of GetFFSplitEngagementId: the override is matched by
                // engagement product id.
                case "GetProSplitEngagementId":

                    sql.Append(" SELECT sp.splitengagementid ");
                    sql.Append(" FROM   splitbillproductoverride sp WITH (NOLOCK) ");
                    sql.Append("        INNER JOIN splitbillingrule sb WITH (NOLOCK) ");
                    sql.Append("          ON sp.splitengagementid = sb.splitengagementid ");
                    sql.Append(" WHERE  sp.engagementproductid = @EngProductId ");
                    sql.Append("        AND sb.customerid = @CustomerId ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // EngProductId feeds @EngProductId here and @ProjectId in the project
                        // variant.
                        db.AddInParameter(dbCommandWrapper, "@EngProductId", DbType.Guid, this.EngProductId);
                        db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("splitengagementid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;

                // Project counterpart of the split lookups: the override is matched by project.
                case "GetProjectSplitEngagementId":

                    sql.Append(" SELECT sp.splitengagementid ");
                    sql.Append(" FROM   SplitBillProjectOverride sp WITH (NOLOCK) ");
                    sql.Append("        INNER JOIN splitbillingrule sb WITH (NOLOCK) ");
                    sql.Append("          ON sp.splitengagementid = sb.splitengagementid ");
                    sql.Append(" WHERE  sp.ProjectId = @ProjectId ");
                    sql.Append("        AND sb.customerid = @CustomerId ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The project id is taken from EngProductId, so callers must put the
                        // project id in that property for this case.
                        db.AddInParameter(dbCommandWrapper, "@ProjectId", DbType.Guid, this.EngProductId);
                        db.AddInParameter(dbCommandWrapper, "@CustomerId", DbType.Guid, this.CustomerId);

                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                Int32 iRecords = 0;
                                while (dr.Read())
                                {
                                    iRecords = iRecords + 1;
                                    this.ReturnString = dr.GetNullableGuid("splitengagementid").ToString();

                                }
                                if (iRecords == 0)
                                {
                                    this.ReturnString = "-10";
                                }
                                else if (iRecords > 1)
                                {
                                    this.ReturnString = "-11";
                                }
                            }
                        }
                    }

                    break;
                // Returns the request type's code when the engagement has requests of that type
                // and no billing rule with a NULL request type.
                case "CanChangeRequestType":
                    sql.Append("SELECT rt.code ");
                    sql.Append("FROM   request r WITH (NOLOCK) ");
                    sql.Append("       INNER JOIN requesttype rt WITH (NOLOCK) ");
                    sql.Append("         ON r.requesttype = rt.code ");
                    sql.Append("WHERE  r.engagementid = @EngagementId ");
                    sql.Append("       AND r.requesttype = @RequestType ");
                    // If the engagement has any rule with a NULL request type, NOT EXISTS fails
                    // and the query returns no row, so ReturnString becomes empty.
                    sql.Append("       AND NOT EXISTS (SELECT * ");
                    sql.Append("                       FROM   engrequestbillingrule e ");
                    sql.Append("                       WHERE  e.engagementid = @EngagementId ");
                    sql.Append("                              AND e.requesttype IS NULL) ");

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        db.AddInParameter(dbCommandWrapper, "@RequestType", DbType.String, this.RequestType);
                        // ExecuteScalar reads only the first column of the first row, so several
                        // matching requests give the same code.
                        var result = db.ExecuteScalar(dbCommandWrapper);
                        // ExecuteScalar returns null when there is no row, which becomes an empty
                        // string. DBNull turns into an empty string through ToString.
                        this.ReturnString = (result == null ? string.Empty : result.ToString());
                    }
                    break;
                // Found becomes true when either branch of the batch returns a row; one locked
                // project or task is enough.
                case "IsAnyActiveProjectLocked":
                    // CT holds the engagement's active projects. Found becomes true when such a
                    // project, or an undeleted task in one, has a RecordLock row.
                    var sqlProjects = @"
;WITH CT(ProjectId) 
 AS (SELECT ProjectId FROM Project WITH (NOLOCK) WHERE EngagementId = @EngagementId AND Deleted = 0x0 AND ProjectStatus = 'A') 
SELECT TOP 1 1 
FROM CT 
INNER JOIN RecordLock rl WITH (NOLOCK) ON CT.ProjectId = rl.RecordId 
UNION ALL 
SELECT TOP 1 1 
FROM CT 
INNER JOIN Tasks t WITH (NOLOCK) ON CT.ProjectId = t.ProjectId AND t.Deleted = 0x0 
INNER JOIN RecordLock rl WITH (NOLOCK) ON t.TaskId = rl.RecordId; ";
                    // The text starts with a semicolon before WITH, so the CTE is never read as
                    // part of an earlier statement.
                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db,sqlProjects))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        if (dbCommandWrapper != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                // UNION ALL of two TOP 1 selects returns at most two rows; one
                                // Read is enough to set Found.
                                if (dr.Read())
                                    this.Found = true;
                            }
                        }
                    }
                    break;
                // With access, the engagement's approver ids and names are read, together with
                // whether the expense approver field is hidden in the metadata.
                case "GetContractApprovers":
                    // The batch returns no rows when the logged-in user has no access to the
                    // engagement, so Found stays false. The approver properties are filled only
                    // when a row comes back.
                    var withSpSql = @"
IF(ISNULL((SELECT dbo.F_AccessCheckEngagement(@LoggedInUserId, @EngagementId, 0x0)), 0x0) = 0x0)
BEGIN
	RETURN
END

SELECT
	e.EnableProjectTimeApproval,
	e.TimeApproverId,
	ISNULL(rTime.FullName,'') as TimeApproverName,
	e.ExpenseApproverId,
	ISNULL(rExp.FullName,'') as ExpenseApproverName,
	CAST(meta.Hidden as bit) as ExpAppIsHidden
FROM
	Engagement e WITH(NOLOCK)
	LEFT JOIN Resources rTime WITH(NOLOCK) ON rTime.ResourceId = e.TimeApproverId
	LEFT JOIN Resources rExp WITH(NOLOCK) ON rExp.ResourceId = e.ExpenseApproverId
	CROSS JOIN CPMetadata meta WITH(NOLOCK)
WHERE
	e.EngagementId = @EngagementId
	AND meta.Entity = 'engagement' AND meta.Field = 'ExpApp'; ";

                    using (var dbCommandWrapper = CPUtilities.GetSqlStringCommand(db, withSpSql))
                    {
                        db.AddInParameter(dbCommandWrapper, "@EngagementId", DbType.Guid, this.EngagementId);
                        // The logged-in user is read from the CSLA global context, as in
                        // GetExchangeRateBasedOnDate; a missing entry throws at ToString.
                        db.AddInParameter(dbCommandWrapper, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                        if (dbCommandWrapper != null)
                        {
                            // The CROSS JOIN needs the CPMetadata row for entity 'engagement' and
                            // field 'ExpApp'. Without it no row returns, and Found stays unchanged
                            // even when access passes.
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommandWrapper)))
                            {
                                if (dr.Read())
                                {
                                    this.Found = true;
                                    this.EnableProjectTimeApproval = dr.GetBoolean("EnableProjectTimeApproval");
                                    // The left joins keep the row when an approver is missing, but
                                    // the approver id columns themselves come straight from the
                                    // engagement row.
                                    this.TimeApproverId = dr.GetGuid("TimeApproverId");
                                    this.TimeApproverName = dr.GetString("TimeApproverName");
                                    this.ExpenseApproverId = dr.GetGuid("ExpenseApproverId");
                                    this.ExpenseApproverName = dr.GetString("ExpenseApproverName");
                                    this.ExpAppIsHidden = dr.GetBoolean("ExpAppIsHidden");
                                }
                            }
                        }
                    }
                    break;

                // Any CommandType not listed above throws, so callers must use one of the exact
                // strings in this switch.
                default:
                    throw new NotImplementedException();
            }
        }
    }
}
