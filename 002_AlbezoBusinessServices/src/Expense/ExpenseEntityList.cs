/*
 * Builds and loads the editable, disconnected list of expense child objects. GetExpenses turns an
 * ExpenseDTOFilter into SQL WHERE conditions and builds one large SELECT over expenses joined to
 * customer, engagement, project and lookup tables. When asked, it also unions in credit-card feed
 * rows for the same resource that are not yet linked to an expense. It runs the query and hands
 * the reader to the data portal, which calls Child_Fetch to turn each row into an ExpenseEntity
 * through ExpenseEntity.GetItem. NewItem creates a child under the parent expense report and
 * appends it, so the list must already belong to an ExpenseReportEntity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.CommonServices;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using Csla.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// Writeable, disconnected list containing Expense entities. Inherits from CPBusinessListBase.
    /// </summary>
    [Serializable()]
    public class ExpenseEntityList : CPBusinessListBase<ExpenseEntityList, ExpenseEntity>
    {
        #region public factory methods

        /// <summary>
        /// Create a new child item under the parent expense report and add it to the list.
        /// </summary>
        public ExpenseEntity NewItem()
        {
            // The parent report is passed as the creation criteria so the child is built under it;
            // the cast throws InvalidCastException if Parent is some other type, and a null Parent
            // is passed on as null.
            ExpenseEntity ExpenseEntityChild = DataPortal.CreateChild<ExpenseEntity>(new SingleCriteria<ExpenseEntity, ExpenseReportEntity>((ExpenseReportEntity)Parent));
            // The same instance is added and returned, so the caller can keep editing an item that
            // is already in the list.
            this.Add(ExpenseEntityChild);
            return ExpenseEntityChild;
        }

        #endregion
        #region shared methods

        /// <summary>
        /// Returns an empty list with no database access, unlike GetList and GetExpenses.
        /// </summary>
        internal static ExpenseEntityList NewList()
        {
            return new ExpenseEntityList();
        }

        /// <summary>
        /// Works on a reader the caller has already opened and does not dispose it; Child_Fetch
        /// consumes rows until Read returns false, so the reader must sit before the first expense
        /// row and is left exhausted.
        /// </summary>
        internal static ExpenseEntityList GetList(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            return DataPortal.FetchChild<ExpenseEntityList>(reader, suppressRuleCheck);
        }

        /// <summary>
        /// Only ResourceId is required. Every other filter member is optional and adds no condition
        /// when null, or None for ApprovalStatus. Conditions are joined with AND, so each extra
        /// member narrows the result.
        /// </summary>
        public static ExpenseEntityList GetExpenses(ExpenseDTOFilter filter)
        {
            // ResourceId is checked here because it feeds the @ResourceId parameter, which both
            // the attachment function join and the credit-card branch depend on.
            if (filter == null) { throw new ArgumentNullException("filter", "Parameter cannot be null."); }
            if (!filter.ResourceId.HasValue) { throw new ArgumentException("ResourceId cannot be null.", "filter"); }

            // Each optional filter member appends at most one condition string here; they are
            // combined into one WHERE clause further down.
            List<string> whereClauses = new List<string>();

            if (filter.Editable != null)
            {
                // Editable is a bit column, so true becomes 0x1 and false 0x0.
                whereClauses.Add(filter.Editable.Value ? "Expense.Editable = 0x1" : "Expense.Editable = 0x0");
            }
            if (filter.ExpenseReportId != null)
            {
                // An empty Guid means the expense is not on any report. IsNull maps a NULL
                // ExpenseReportId to the empty Guid, so rows holding NULL and rows holding the
                // empty Guid both match. Any other Guid must match exactly.
                whereClauses.Add(filter.ExpenseReportId.Value == Guid.Empty ?
                    string.Format("IsNull(Expense.ExpenseReportId, '{0}') = '{0}'", Guid.Empty) :
                    string.Format("Expense.ExpenseReportId = '{0}'", filter.ExpenseReportId.Value)
                );
            }
            // ApprovalStatus None means no status condition is added.
            if (filter.ApprovalStatus != Albezo.CommonServices.ExpenseReportStatus.None)
            {
                string filterStatus = string.Empty;

                // Maps the enum to the short code stored in Expense.ApprovalStatus; any value not
                // listed falls to default and leaves the code empty.
                switch (filter.ApprovalStatus)
                {
                    case Albezo.CommonServices.ExpenseReportStatus.Disapproved:
                        filterStatus = "D";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.Submitted:
                        filterStatus = "S";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.SubmittedImported:
                        filterStatus = "ST";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.PreFinalized:
                        filterStatus = "PF";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.Approved:
                        filterStatus = "A";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.RepliedByManager:
                        filterStatus = "RM";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.RepliedByManagerImported:
                        filterStatus = "RMT";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.RepliedByFinance:
                        filterStatus = "RF";
                        break;
                    case Albezo.CommonServices.ExpenseReportStatus.Removed:
                        filterStatus = "R";
                        break;
                    default:
                        filterStatus = string.Empty;
                        break;
                }
                // With no code, this adds the same "not on any report" test used for an empty
                // ExpenseReportId instead of a status test. Example: Approved adds
                // Expense.ApprovalStatus = 'A'.
                whereClauses.Add(filterStatus == string.Empty ?
                    string.Format("IsNull(Expense.ExpenseReportId, '{0}') = '{0}'", Guid.Empty) :
                    string.Format("Expense.ApprovalStatus = '{0}'", filterStatus)
                );
            }
            // CustomerId, EngagementId and ProjectId are each written into the SQL text as quoted
            // values and compared only when set.
            if (filter.CustomerId != null)
            {
                whereClauses.Add(string.Format("Expense.CustomerId = '{0}'", filter.CustomerId));
            }
            if (filter.EngagementId != null)
            {
                whereClauses.Add(string.Format("Expense.EngagementId = '{0}'", filter.EngagementId));
            }
            if (filter.ProjectId != null)
            {
                whereClauses.Add(string.Format("Expense.ProjectId = '{0}'", filter.ProjectId));
            }

            // Example: Editable = true and ProjectId = X gives "WHERE Expense.Editable = 0x1 AND
            // Expense.ProjectId = 'X'". With no optional members set, the string is empty and only
            // the joins limit the main SELECT.
            string whereClause = whereClauses.Count > 0 ? string.Format("WHERE {0}", string.Join(" AND ", whereClauses)) : string.Empty;

            // 6000 is only the builder's starting capacity; it grows if the query text is longer.
            StringBuilder queryBuilder = new StringBuilder(6000);
            // These columns and aliases define the row shape that ExpenseEntity.GetItem reads. The
            // credit-card SELECT below must return the same columns in the same order, so any
            // change here needs a matching change there. CCFeedId comes from a parameter set to
            // the empty Guid.
            queryBuilder.Append(" SELECT	cust.Customerid, cust.Name 'Customername', cust.Alternatename 'Customeralternatename', eg.Engagementid, eg.Name 'Engagementname', @CCFeedId 'CCFeedId', ");
            queryBuilder.Append(" eg.Alternatename 'Engagementalternatename', p.Projectid, p.Name 'Projectname', p.Alternatename	'Projectalternatename', t.Taskid, t.Name 'Taskname', ");
            queryBuilder.Append(" ec.Id 'ExpenseCategoryId', ec.Name	'Expensecategoryname', et.Expensetypeid, et.[Description] 'ExpenseTypeName', Expense.Expenseid, ");
            queryBuilder.Append(" Expense.Globalworkgroupid, gwg.Name 'Globalworkgroupname', Expense.Workgroupid, wg.Name 'Workgroupname', Expense.Resourceid, r.Name 'Resourcename', ");
            queryBuilder.Append(" Expense.[Description], Expense.Billable, Expense.Reimbursableexpense, Expense.Expensedate, Expense.Quantity, Expense.Unitprice, Expense.Rejected, ");
            queryBuilder.Append(" Expense.RejectedOn, Expense.RejectedBy, rejectedres.Name 'RejectedByName', Expense.Reason, Expense.Recoverabletaxid, Expense.Taxamount, Expense.Currencycode, cd.[Description] 'Currencycodename', Expense.Exchangerate, ");
            queryBuilder.Append(" Expense.Worklocationgroupid, wlg.Name 'Worklocationgroupname', wlg.[Description] 'Worklocationgroupalternatename', Expense.Worklocationid, ");
            queryBuilder.Append(" wl.Name 'Worklocationname', wl.[Description] 'Worklocationalternatename', Expense.Workcodecategoryid, wcc.Name	'Workcodecategoryname', ");
            queryBuilder.Append(" wcc.[Description] 'Workcodecategoryalternatename', Expense.Workcodeid, wc.Name Workcodename, wc.[Description] 'Workcodealternatename', ");
            queryBuilder.Append(" ts.Name 'Taxdescription', et.FixedQuantity, et.FixedUnitCost, et.EnableCurrency, Expense.Fixedfeeid, ");
            // Joins the first 20 characters of the deliverable, the billing date cast to 12
            // characters and the billing amount with " | ". Missing parts become '' or 0, so the
            // whole string is not turned into NULL.
            queryBuilder.Append(" Left(Isnull(ff.Deliverable,''),20)	+ ' | '	+ Cast(Isnull(ff.Billingdate,'') AS VARCHAR(12)) + ' | ' + Cast(Isnull(ff.Billingamount,0) AS VARCHAR(20)) 'Fixedfeedescription', ");
            queryBuilder.Append(" Expense.Createdon, Expense.Createdby, cb.Name Createdbyname, Expense.Updatedon, Expense.Updatedby, ub.Name	'Updatedbyname', eg.FedAudit, ");
            // ExpenseAmount is quantity times unit price. ExpenseTotal multiplies it by the stored
            // exchange rate, or by F_FindInvoiceExchangeRate when the stored rate is NULL or 0,
            // with 1 used if that also returns NULL. Example: 2 × 50 with rate 0 and no rate found
            // gives 100 × 1 = 100.
            queryBuilder.Append(" ( Expense.Quantity * Expense.UnitPrice	) 'ExpenseAmount', ( Expense.Quantity * Expense.UnitPrice	) *	case when isNull(Expense.Exchangerate, 0) = 0 then ");
            queryBuilder.Append(" isNull(dbo.F_FindInvoiceExchangeRate(wg.DefaultBillingOfficeId, wgm.GlobalWorkgroupId, wgm.WorkgroupId, Expense.CurrencyCode, r.BaseCurrency, expense.ExpenseDate) ");
            queryBuilder.Append(" , 1) else Expense.ExchangeRate	end 'ExpenseTotal', Expense.BookedByResourceId, bb.Name	'BookedByResourceName',pwd.AllLocations, pwd.AllWorkCodes, ");
            // The def-prefixed columns carry the project's work defaults from ProjectWorkDefaults;
            // they are NULL when the project has no defaults row.
            queryBuilder.Append(" pwd.AllowExpenseLocOverride, pwd.AllowNonProjectLocations, p.AllowExpenseOveride, pwd.WorkLocationGroupID defWorkLocationGroupID, ");
            // TaxPercentage is looked up for the expense's recoverable tax id as of its expense
            // date.
            queryBuilder.Append(" pwd.WorkLocationID defWorkLocationID, pwd.WorkCodeCategoryID defWorkCodeCategoryID, pwd.WorkCodeID defWorkCodeID,dbo.F_TaxSchedulePercent(Expense.Recoverabletaxid, Expense.Expensedate) 'TaxPercentage', ");
            queryBuilder.Append(" p.ProjectStatus,eg.BillingOfficeId,tt.AttachStatus AttachStatus,et.AttachmentRequired AttachmentRequired,et.AttachmentThreshold AttachmentThreshold, ");
            // CalculatedExchangeRate and the CC columns are constants in this branch; only the
            // credit-card branch fills CCExpenseAmount and CCCurrencycode with real values.
            queryBuilder.Append(" et.AttachThresholdCurrency AttachThresholdCurrency,tt.AttachThresholdRate AttachThresholdRate,Expense.Editable Editable,1.0 CalculatedExchangeRate, ");
            queryBuilder.Append(" 0.0 CCExpenseAmount,''		CCCurrencycode,'' CCCurrencycodename,0.0 CCExchangeRate,Expense.ApprovalStatus,ers.[Description] ApprovalStatusDesc, ");
            queryBuilder.Append(" Expense.ExpenseReportID ExpenseReportId,er.ExpenseReportNumber,bo.[Description] BODescription,ff.Deliverable FFDeliverable,ff.Billingdate FFBillingDate, ");
            queryBuilder.Append(" ff.Billingamount FFBillingAmount ");
            // Because of the inner joins, an expense appears only when its project, engagement,
            // customer, billing office, category, type, work location group and work location rows
            // all exist. The outer-joined lookups may instead yield NULL names.
            queryBuilder.Append(" FROM	Customer cust WITH (NOLOCK) ");
            queryBuilder.Append(" INNER JOIN Engagement eg WITH (NOLOCK) ON cust.Customerid = eg.Customerid ");
            queryBuilder.Append(" INNER JOIN BillingOffice bo WITH(NOLOCK) ON eg.BillingOfficeId = bo.BillingOfficeId ");
            queryBuilder.Append(" INNER JOIN Project p WITH (NOLOCK) ON eg.Engagementid = p.Engagementid ");
            queryBuilder.Append(" INNER JOIN Expense WITH (NOLOCK) ON p.Projectid = Expense.Projectid ");
            queryBuilder.Append(" LEFT OUTER JOIN Tasks t WITH (NOLOCK) ON Expense.Associatedtaskid = t.Taskid ");
            queryBuilder.Append(" INNER JOIN Expensecategory ec WITH (NOLOCK) ON ec.Id = Expense.Categoryid ");
            queryBuilder.Append(" INNER JOIN Expensetype et WITH (NOLOCK) ON et.Expensetypeid = Expense.Expensetype ");
            queryBuilder.Append(" LEFT OUTER JOIN Taxschedule ts WITH (NOLOCK) ON ts.Taxscheduleid = Expense.Recoverabletaxid ");
            // The Deleted test sits in the ON clause, so a deleted tax schedule only blanks the
            // tax columns and keeps the expense row; in the WHERE clause it would drop the row.
            queryBuilder.Append(" AND ts.Deleted = 0x0 ");
            queryBuilder.Append(" LEFT OUTER JOIN Fixedfeeschedule ff ON Expense.Fixedfeeid = ff.Fixedfeeid ");
            queryBuilder.Append(" AND ff.Deleted = 0x0 ");
            queryBuilder.Append(" LEFT OUTER JOIN Resources r WITH (NOLOCK) ON Expense.Resourceid = r.Resourceid ");
            queryBuilder.Append(" INNER JOIN Worklocationgroups wlg WITH (NOLOCK) ON Expense.Worklocationgroupid = wlg.Worklocationgroupid ");
            queryBuilder.Append(" INNER JOIN Worklocations wl WITH (NOLOCK) ON Expense.Worklocationid = wl.Worklocationid ");
            queryBuilder.Append(" LEFT OUTER JOIN Workcodecategories wcc WITH (NOLOCK) ON Expense.Workcodecategoryid = wcc.Workcodecategoryid ");
            queryBuilder.Append(" LEFT OUTER JOIN Workcodes wc WITH (NOLOCK) ON Expense.Workcodeid = wc.Workcodeid ");
            queryBuilder.Append(" LEFT OUTER JOIN Currencydescription cd WITH (NOLOCK) ON Expense.Currencycode = cd.Code ");
            queryBuilder.Append(" LEFT OUTER JOIN Globalworkgroup gwg WITH (NOLOCK) ON Expense.Globalworkgroupid = gwg.Globalworkgroupid ");
            queryBuilder.Append(" LEFT OUTER JOIN Workgroup wg WITH (NOLOCK) ON Expense.Workgroupid = wg.Workgroupid ");
            queryBuilder.Append(" LEFT OUTER JOIN Resources cb WITH (NOLOCK) ON Expense.Createdby = cb.Resourceid ");
            queryBuilder.Append(" LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON Expense.Updatedby = ub.Resourceid ");
            queryBuilder.Append(" LEFT OUTER JOIN Resources bb WITH (NOLOCK) ON Expense.BookedByResourceId = bb.Resourceid ");
            queryBuilder.Append(" LEFT OUTER JOIN Resources rejectedres WITH (NOLOCK) ON Expense.RejectedBy = rejectedres.ResourceId ");
            queryBuilder.Append(" LEFT OUTER JOIN WorkgroupMember wgm WITH (NOLOCK) ON  wgm.WorkgroupId = Expense.Workgroupid and wgm.ResourceId=Expense.ResourceId ");
            queryBuilder.Append(" LEFT OUTER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON p.ProjectId=pwd.projectId ");
            // This inner join also filters the main branch: only expenses the function returns for
            // @ResourceId appear. The WHERE conditions never name ResourceId, so this call is the
            // only place it reaches this branch.
            queryBuilder.Append(" INNER JOIN dbo.FT_ValidateExpenseAttachment(@ResourceId, 'EXP') tt ON tt.ExpenseId = Expense.ExpenseId ");
            queryBuilder.Append(" LEFT OUTER JOIN ExpenseReport er WITH(NOLOCK) ON Expense.ExpenseReportID = er.ExpenseReportID ");
            queryBuilder.Append(" LEFT OUTER JOIN ExpenseReportStatus ers WITH (NOLOCK) ON Expense.ApprovalStatus = ers.ExpenseStatusID ");
            // The built WHERE text applies only to this first SELECT; the credit-card rows below
            // have their own WHERE.
            queryBuilder.Append(whereClause);
            // UNION, unlike UNION ALL, also drops duplicate rows across the two branches.
            if (filter.ReturnCCExpenses)
            {
                queryBuilder.Append(" UNION ");

                // Feed rows have no project context, so id columns get the empty Guid and names
                // get empty strings to keep the first SELECT's shape. Quantity is 1 and Unitprice
                // is the feed amount, so the resulting amount equals the feed amount.
                queryBuilder.Append(" SELECT	@EmptyGuid 'Customerid', '' 'Customername', '' 'Customeralternatename', @EmptyGuid 'Engagementid', '' 'Engagementname', eccf.CCFeedId, ");
                queryBuilder.Append(" '' 'Engagementalternatename', @EmptyGuid 'Projectid', '' 'Projectname', '' 'Projectalternatename', @EmptyGuid 'Taskid', '' 'Taskname', ");
                queryBuilder.Append(" ISNULL(eccf.CategoryId, @EmptyGuid) 'ExpenseCategoryId', ec.Name 'Expensecategoryname', ISNULL(eccf.Expensetype, @EmptyGuid) 'Expensetypeid', et.[Description] 'ExpenseTypeName', ISNULL(eccf.Expenseid, @EmptyGuid), ");
                queryBuilder.Append(" @EmptyGuid 'Globalworkgroupid', '' 'Globalworkgroupname', @EmptyGuid 'Workgroupid', '' 'Workgroupname', eccf.Resourceid, r.Name 'Resourcename', ");
                queryBuilder.Append(" eccf.[Description], 0x0 'Billable', ISNULL(ec.Reimbursable, 0x0) 'Reimbursableexpense', eccf.Expensedate, 1 'Quantity', eccf.Amount 'Unitprice', 0x0 'Rejected', ");
                queryBuilder.Append(" '' 'RejectedOn', @EmptyGuid 'RejectedBy', '' 'RejectedByName', '' 'Reason', @EmptyGuid 'Recoverabletaxid', eccf.Taxamount, eccf.Currency 'Currencycode', cd.[Description] 'Currencycodename', 0.0 'Exchangerate', ");
                queryBuilder.Append(" @EmptyGuid 'Worklocationgroupid', '' 'Worklocationgroupname', '' 'Worklocationgroupalternatename', @EmptyGuid 'Worklocationid', ");
                queryBuilder.Append(" '' 'Worklocationname', '' 'Worklocationalternatename', @EmptyGuid 'Workcodecategoryid', '' 'Workcodecategoryname', ");
                queryBuilder.Append(" '' 'Workcodecategoryalternatename', @EmptyGuid 'Workcodeid', '' Workcodename, '' 'Workcodealternatename', ");
                queryBuilder.Append(" '' 'Taxdescription', et.FixedQuantity, et.FixedUnitCost, et.EnableCurrency, @EmptyGuid 'Fixedfeeid', ");
                queryBuilder.Append(" '' 'Fixedfeedescription', ");
                queryBuilder.Append(" eccf.Createdon, ISNULL(eccf.Createdby, @EmptyGuid) 'CreatedBy', cb.Name Createdbyname, eccf.Updatedon, ISNULL(eccf.Updatedby, @EmptyGuid) 'UpdatedBy', ub.Name	'Updatedbyname', 0x0 'FedAudit', ");
                queryBuilder.Append(" eccf.Amount 'ExpenseAmount', eccf.Amount'ExpenseTotal', eccf.ResourceId 'BookedByResourceId', bb.Name	'BookedByResourceName', 0x0 'AllLocations', 0x0 'AllWorkCodes', ");
                queryBuilder.Append(" 0x0 'AllowExpenseLocOverride', 0x0 'AllowNonProjectLocations', 0x0 'AllowExpenseOveride', @EmptyGuid 'defWorkLocationGroupID', ");
                queryBuilder.Append(" @EmptyGuid 'defWorkLocationID', @EmptyGuid 'defWorkCodeCategoryID', @EmptyGuid 'defWorkCodeID', 0.0 'TaxPercentage', ");
                queryBuilder.Append(" '' 'ProjectStatus', @EmptyGuid 'BillingOfficeId', '' 'AttachStatus', ISNULL(et.AttachmentRequired, 0) 'AttachmentRequired', ISNULL(et.AttachmentThreshold,0.0) 'AttachmentThreshold', ");
                // Feed rows are always marked editable. The CC columns carry the feed's amount and
                // currency.
                queryBuilder.Append(" ISNULL(et.AttachThresholdCurrency, '') 'AttachThresholdCurrency', 0.0 'AttachThresholdRate', 0x1 'Editable', 1.0 CalculatedExchangeRate, ");
                queryBuilder.Append(" eccf.Amount 'CCExpenseAmount',eccf.Currency 'CCCurrencycode',cd.[Description] 'CCCurrencycodename',0.0 CCExchangeRate,'' 'ApprovalStatus','' 'ApprovalStatusDesc', ");
                queryBuilder.Append(" @EmptyGuid 'ExpenseReportID',null 'ExpenseReportNumber','' 'BODescription','' 'FFDeliverable','' 'FFBillingDate', ");
                queryBuilder.Append(" 0.0 'FFBillingAmount' ");
                queryBuilder.Append(" FROM	ExpenseCreditCardFeed eccf WITH (NOLOCK) ");
                queryBuilder.Append(" LEFT OUTER JOIN Expensecategory ec WITH (NOLOCK) ON ec.Id = eccf.Categoryid ");
                queryBuilder.Append(" LEFT OUTER JOIN Expensetype et WITH (NOLOCK) ON et.Expensetypeid = eccf.Expensetype ");
                queryBuilder.Append(" LEFT OUTER JOIN Resources r WITH (NOLOCK) ON eccf.Resourceid = r.Resourceid ");
                queryBuilder.Append(" LEFT OUTER JOIN Currencydescription cd WITH (NOLOCK) ON eccf.Currency = cd.Code ");
                queryBuilder.Append(" LEFT OUTER JOIN Resources cb WITH (NOLOCK) ON eccf.Createdby = cb.Resourceid ");
                queryBuilder.Append(" LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON eccf.Updatedby = ub.Resourceid ");
                queryBuilder.Append(" LEFT OUTER JOIN Resources bb WITH (NOLOCK) ON eccf.ResourceId = bb.Resourceid ");
                // Returns only feed rows with ExpenseId equal to the empty Guid that belong to the
                // requested resource; the filter's other members do not apply here.
                queryBuilder.Append(" WHERE eccf.ExpenseId = @EmptyGuid AND eccf.ResourceId = @ResourceId ");
            }
            // After a UNION, ORDER BY sorts the combined result and refers to output aliases, so
            // both branches must keep these alias names.
            queryBuilder.Append(" Order by Customername, Engagementname, Projectname, ExpenseDate, ExpenseTypeName");
            

            Database database = CPUtilities.CreateDatabase();

            CPSafeDataReader reader;
            // The command is disposed when this block ends, but the reader it produced stays open
            // until the second using disposes it.
            using (DbCommand queryCommand = CPUtilities.GetSqlStringCommand(database, queryBuilder.ToString()))
            {
                // @CCFeedId and @EmptyGuid both hold the empty Guid; @ResourceId is the filter's
                // required resource.
                database.AddInParameter(queryCommand, "@CCFeedId", DbType.Guid, Guid.Empty);
                database.AddInParameter(queryCommand, "@EmptyGuid", DbType.Guid, Guid.Empty);
                database.AddInParameter(queryCommand, "@ResourceId", DbType.Guid, filter.ResourceId);
                reader = new CPSafeDataReader(database.ExecuteReader(queryCommand));
            }

            using (reader)
            {
                // Passing true skips rule checks on every loaded item. The using block disposes
                // the reader even if the fetch throws.
                return DataPortal.FetchChild<ExpenseEntityList>(reader, true);
            }
        }

        #endregion

        #region service calls
        /// <summary>
        /// Create object based on given parameters.
        /// </summary>
        /// <param name="reader">SafeDataReader</param>
        protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // List-changed events are switched off while rows are added, so bound consumers are
            // not notified once per row, and switched back on afterwards.
            this.RaiseListChangedEvents = false;

            while (reader.Read())
            {
                // Each row becomes one ExpenseEntity; suppressRuleCheck is passed on so the item
                // decides whether to run its rules.
                this.Add(ExpenseEntity.GetItem(reader, suppressRuleCheck));
            }
            this.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
