/*
 * Runs expense-report workflow steps as one CSLA command: the static factories load an action code
 * and its inputs into managed properties, then call DataPortal_Execute directly, which switches on
 * the action and chains private helpers in a fixed order. Each helper opens its own database
 * command against expense, report, tax, attachment, audit and payroll tables, and the shown code
 * opens no transaction around them. ExpenseReportStatusID is shared state: the Approve,
 * RejectReport and Discard branches rewrite it before later helpers read it. Results come back on
 * the same instance through OutputField, and through Found for approver checks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Notifications;

using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Core;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// Marked serializable so the command and its managed properties can travel through the CSLA
    /// data portal, although the factories here run DataPortal_Execute in the calling process.
    /// </summary>
    [Serializable]
    public class ExpenseReportProcessCommand : CPCommandBase<ExpenseReportProcessCommand>
    {
        /// <summary>
        /// Selects the branch of DataPortal_Execute; the explicit values keep each member's number
        /// fixed if members are reordered.
        /// </summary>
        public enum ExpenseReportAction
        {
            RejectReport = 0,
            RejectReportItems = 1,
            Approve = 2,
            AddComment = 3,
            /// <summary>
            /// Writes only the report status, using whatever code the caller passes in.
            /// </summary>
            Received = 4,
            Discard = 5,
            Submit = 6,
            /// <summary>
            /// Rebuilds the report's category totals without touching expense rows.
            /// </summary>
            Recalculated = 7,
            Modify = 8,
            /// <summary>
            /// Set by IsApprover; the branch reports its answer through Found rather than
            /// OutputField.
            /// </summary>
            ManagerCheck = 9,
            UpdateApprovers = 10,
            /// <summary>
            /// AddExpenseItems and RemoveExpenseItems are chosen from ExpensesAction by
            /// UpdateDraftExpenseReportExpensesCollection and share one handler.
            /// </summary>
            AddExpenseItems = 11,
            RemoveExpenseItems = 12

        }

        /// <summary>
        /// Instructs what ExpensesAction to be taked using the ExpenseReportProcessCommand.
        /// </summary>
        public enum ExpensesAction
        {
            /// <summary>
            /// Read the specification naming for UpdateDraftExpenseReportExpensesCollection method.
            /// </summary>
            Add = 0,

            /// <summary>
            /// Read the specification naming for UpdateDraftExpenseReportExpensesCollection method.
            /// </summary>
            Remove = 1
        }

        /// <summary>
        /// Instructs what ExpenseReportApproverType to be taked using the ExpenseReportProcessCommand.
        /// </summary>
        public enum ExpenseReportApproverType
        {
            /// <summary>
            /// Actual manager of the user.
            /// </summary>
            IsManager = 0,

            /// <summary>
            /// Finance role user.
            /// </summary>
            IsFinance = 1,

            /// <summary>
            /// Threshold expense approver role user.
            /// </summary>
            IsThreshold = 2,

            /// <summary>
            /// All involved approvers of the expense report.
            /// </summary>
            AllLevels = 3
        }
        /// <summary>
        /// CSLA managed-property registrations; each wrapper reads and writes through ReadProperty
        /// and LoadProperty, which skip authorization and business-rule checks.
        /// </summary>
        public static readonly PropertyInfo<ExpenseReportAction> ActionProperty = RegisterProperty<ExpenseReportAction>(c => c.Action);
        /// <summary>
        /// ExpenseReportAction parameter
        /// </summary>
        private ExpenseReportAction Action
        {
            get { return ReadProperty(ActionProperty); }
            set { LoadProperty(ActionProperty, value); }
        }

        /// <summary>
        /// Only the ManagerCheck branch reads this; it defaults to IsManager when a factory leaves
        /// it unset.
        /// </summary>
        public static readonly PropertyInfo<ExpenseReportApproverType> ApproverTypeProperty = RegisterProperty<ExpenseReportApproverType>(c => c.ApproverType);
        /// <summary>
        /// Approver Type to check approve status.
        /// </summary>
        public ExpenseReportApproverType ApproverType
        {
            get { return ReadProperty(ApproverTypeProperty); }
            set { LoadProperty(ApproverTypeProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ExpenseReportIDProperty = RegisterProperty<Guid>(c => c.ExpenseReportID);
        /// <summary>
        /// ExpenseReportID parameter
        /// </summary>
        private Guid ExpenseReportID
        {
            get { return ReadProperty(ExpenseReportIDProperty); }
            set { LoadProperty(ExpenseReportIDProperty, value); }
        }

        /// <summary>
        /// Status code string; the Approve, RejectReport and Discard branches overwrite it, and
        /// UpdateExpenseReportStatus chooses its SQL from the value it holds at that point.
        /// </summary>
        public static readonly PropertyInfo<string> ExpenseReportStatusIDProperty = RegisterProperty<string>(c => c.ExpenseReportStatusID);
        /// <summary>
        /// ExpenseReportStatusID parameter
        /// </summary>
        private string ExpenseReportStatusID
        {
            get { return ReadProperty(ExpenseReportStatusIDProperty); }
            set { LoadProperty(ExpenseReportStatusIDProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ManagerIDProperty = RegisterProperty<Guid>(c => c.ManagerID);
        /// <summary>
        /// ManagerID parameter
        /// </summary>
        private Guid ManagerID
        {
            get { return ReadProperty(ManagerIDProperty); }
            set { LoadProperty(ManagerIDProperty, value); }
        }

        /// <summary>
        /// Keyed by ExpenseReportID for report-level text (RejectExpenseReport, InsertComments) and
        /// by expense id for item text (RejectExpenseReportItems, ModifyExpenseReport); the
        /// dictionary indexer throws KeyNotFoundException when the needed key is absent.
        /// </summary>
        public static readonly PropertyInfo<MobileDictionary<Guid, string>> CommentsProperty = RegisterProperty<MobileDictionary<Guid, string>>(c => c.Comments);
        /// <summary>
        /// Comments parameter
        /// </summary>
        private MobileDictionary<Guid, string> Comments
        {
            get { return ReadProperty(CommentsProperty); }
            set { LoadProperty(CommentsProperty, value); }
        }

        // SQL for verifying threshold level of the expense approver, uses resource ID to find all records
        // that have the user in the threshold expense approver role of the report's workgroup.
        private const string IsThresholdApprover = @"SELECT	TOP 1 1 
            FROM	ResourceRole rr WITH (NOLOCK)  
            		INNER JOIN Workgroup w WITH (NOLOCK) ON rr.RoleId = w.ThresholdExpenseApproverId 
            		INNER JOIN ExpenseReport ep (NOLOCK) ON w.WorkgroupId = ep.WorkgroupId 
            WHERE	ep.ExpenseReportId = @ExpenseReportID
            		and rr.ResourceId = @ManagerId ";

        // SQL for verifying finance level of the expense approver, uses resource ID to find all records
        // that have the user in the MultiPurposeRoles role of the report's workgroup.
        private const string IsFinanceApprover = @"SELECT TOP 1 1
            FROM	ExpenseReport ep WITH (NOLOCK) 
            		INNER JOIN MultiPurposeRoles mr WITH (NOLOCK) ON ep.WorkGroupId = mr.id 
            		INNER JOIN ResourceRole rr WITH (NOLOCK) ON mr.RoleId = rr.RoleId 
            WHERE	ep.ExpenseReportId = @ExpenseReportID
            		and rr.ResourceId = @ManagerId ";

        // SQL for verifying file approver level of the expense approver, uses resource ID to find all records
        // that have the user in the ExpenseApproverRecords.
        private const string IsExpenseApprover = @"SELECT TOP 1 1
            FROM	ExpenseApproverRecords er WITH (NOLOCK)
            WHERE	er.ExpenseReportId =  @ExpenseReportId 
            		AND er.ResourceApproverID <> '00000000-0000-0000-0000-000000000000'
            		AND er.ResourceApproverId = @ManagerId ";


        /// <summary>
        /// Dictionary of ExpenseReportItems
        /// </summary>
        private MobileDictionary<Guid, bool> ExpenseReportItems
        {
            get { return ReadProperty(ExpenseReportItemsProperty); }
            set { LoadProperty(ExpenseReportItemsProperty, value); }
        }
        /// <summary>
        /// Keys are expense ids and every key is processed; the bool value only decides whether an
        /// audit trace row is written for that expense in the reject and modify paths.
        /// </summary>
        public static readonly PropertyInfo<MobileDictionary<Guid, bool>> ExpenseReportItemsProperty = RegisterProperty<MobileDictionary<Guid, bool>>(c => c.ExpenseReportItems);

        /// <summary>
        /// The report's resource: used for the attachment policy lookup, the advance balance
        /// update, cache eviction, totals, notifications, and as UpdatedBy when draft expenses are
        /// added or removed.
        /// </summary>
        public static readonly PropertyInfo<Guid> ExpenseReportOwnerProperty = RegisterProperty<Guid>(c => c.ExpenseReportOwner);
        /// <summary>
        /// ExpenseReportOwner parameter
        /// </summary>
        private Guid ExpenseReportOwner
        {
            get { return ReadProperty(ExpenseReportOwnerProperty); }
            set { LoadProperty(ExpenseReportOwnerProperty, value); }
        }

        /// <summary>
        /// Holds "true" or "false" as text; each branch of DataPortal_Execute assigns it last, so a
        /// "false" set inside UpdateExpenseReportStatus is replaced by the branch's "true".
        /// </summary>
        public static readonly PropertyInfo<string> OutputFieldProperty = RegisterProperty<string>(c => c.OutputField);
        /// <summary>
        /// Status field for return
        /// </summary>
        public string OutputField
        {
            get { return ReadProperty(OutputFieldProperty); }
            set { LoadProperty(OutputFieldProperty, value); }
        }

        /// <summary>
        /// Set by each Check helper from whether its query returned a row; when Discard runs
        /// several checks, the last one run decides the value.
        /// </summary>
        public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<bool>(c => c.Found);
        /// <summary>
        /// Status if record is found
        /// </summary>
        public bool Found
        {
            get { return ReadProperty(FoundProperty); }
            set { LoadProperty(FoundProperty, value); }
        }

        public static readonly PropertyInfo<Guid> OutputGuidProperty = RegisterProperty<Guid>(c => c.OutputGuid);
        /// <summary>
        /// Status field for return
        /// </summary>
        public Guid OutputGuid
        {
            get { return ReadProperty(OutputGuidProperty); }
            set { LoadProperty(OutputGuidProperty, value); }
        }



        #region Route to methods

        /// <summary>
        /// To Execute ExpenseReportProcess
        /// </summary>
        /// <returns>ExpenseReportProcessCommand</returns>
        public static ExpenseReportProcessCommand Execute(ExpenseReportAction inputField, Guid expenseReportID, string expenseReportStatusID, Guid managerID, MobileDictionary<Guid, string> comments, Guid expenseReportOwner, MobileDictionary<Guid, bool> expenseReportItems)
        {
            // Loads every input and runs the action in this process by calling DataPortal_Execute
            // directly instead of going through the CSLA DataPortal.
            ExpenseReportProcessCommand cmd = new ExpenseReportProcessCommand()
            {
                Action = inputField,
                ExpenseReportID = expenseReportID,
                ExpenseReportStatusID = expenseReportStatusID,
                ManagerID = managerID,
                Comments = comments,
                ExpenseReportOwner = expenseReportOwner,
                ExpenseReportItems = expenseReportItems
            };

            cmd.DataPortal_Execute();

            // The same instance is returned so the caller can read OutputField and Found after the
            // database work.
            return cmd;
        }

        /// <summary>
        /// Runs an action that needs only the expense report (UpdateApprovers).
        /// </summary>
        public static ExpenseReportProcessCommand Execute(ExpenseReportAction inputField, Guid expenseReportID)
        {
            // Sets only Action and ExpenseReportID, so it fits actions whose helpers read nothing
            // else, such as UpdateApprovers.
            ExpenseReportProcessCommand cmd = new ExpenseReportProcessCommand()
            {
                Action = inputField,
                ExpenseReportID = expenseReportID
            };

            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// Always runs ManagerCheck. Example: IsApprover(AllLevels, reportId, userId) runs
        /// CheckIsApprover, and Found is true when userId matches any of the three approver
        /// queries, while OutputField is "true" either way.
        /// </summary>
        public static ExpenseReportProcessCommand IsApprover(ExpenseReportApproverType inputField, Guid expenseReportID, Guid managerID)
        {
            ExpenseReportProcessCommand cmd = new ExpenseReportProcessCommand()
            {
                Action = ExpenseReportAction.ManagerCheck,
                ApproverType = inputField,
                ExpenseReportID = expenseReportID,
                ManagerID = managerID,
            };

            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// To add or remove expenses of a draft expense report
        /// </summary>
        /// <returns>ExpenseReportProcessCommand</returns>
        public static ExpenseReportProcessCommand UpdateDraftExpenseReportExpensesCollection(Guid expenseReportId, ExpensesAction action, IEnumerable<Guid> expenseItems)
        {
            // The owner comes from the LoggedInUser entry of the CSLA global context parsed as a
            // Guid; a missing entry or non-Guid text throws before any database work.
            ExpenseReportProcessCommand cmd = new ExpenseReportProcessCommand
            {
                Action = action == ExpensesAction.Add ? ExpenseReportAction.AddExpenseItems : ExpenseReportAction.RemoveExpenseItems,
                ExpenseReportID = expenseReportId,
                ExpenseReportOwner = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())
            };
            // Every id maps to true; ToDictionary throws ArgumentException on duplicate ids, and
            // an empty sequence makes the handler return without touching the database.
            cmd.ExpenseReportItems = new MobileDictionary<Guid, bool>(expenseItems.ToDictionary(x => x, x => true));

            cmd.DataPortal_Execute();

            return cmd;
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Dispatches on Action and runs each branch's helpers in sequence; any action not listed
        /// leaves OutputField "false".
        /// </summary>
        protected override void DataPortal_Execute()
        {

            switch (Action)
            {
                case ExpenseReportAction.Submit:
                    // The attachment check runs before any write, so a report with an expense
                    // lacking a required attachment is left unchanged and OutputField becomes
                    // "false".
                    if (ValidateExpenseAttachment()) //Validate if an attachment exist for expense lines that require them
                    {
                        // The status written is whatever code the caller supplied;
                        // UpdateExpenseReportStatus selects its SQL from it.
                        UpdateExpenseReportStatus();
                        // Snapshots recoverable tax for the report's expenses, then
                        // ProcessExpenseApproval routes the report and may send approved
                        // notifications.
                        ProcessTaxDetails();
                        UpdateExpenseApprover();
                        OutputField = "true";
                    }
                    else OutputField = "false";
                    break;
                case ExpenseReportAction.Recalculated:
                    // Old category rows are deleted first, then the stored procedure builds them
                    // again for the report's current expenses.
                    DeleteExpenseReportCategoryTotal();
                    CalculateExpenseReportCategoryTotal();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.Received:
                    // A code with no matching SQL in UpdateExpenseReportStatus writes nothing, yet
                    // OutputField still ends as "true".
                    UpdateExpenseReportStatus();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.Discard:
                    // Picks a code by asking in turn whether ManagerID is a finance, file-level or
                    // threshold approver; the first match wins, so a user matching both finance
                    // and threshold gets "RF", and "D" is used when none match.
                    if (CheckIsFinance())
                    {
                        ExpenseReportStatusID = "RF";
                    }
                    else if (CheckIsManager())
                    {
                        ExpenseReportStatusID = "RM";
                    }
                    else if (CheckIsThreshold())
                    {
                        ExpenseReportStatusID = "RMT";
                    }
                    else
                    {
                        ExpenseReportStatusID = "D";
                    }

                    // RestoreAdvanceBalance reads the report's Advance and returned-currency
                    // columns, so it runs before the delete procedure; the chosen status code is
                    // never passed to UpdateExpenseReportStatus in this branch.
                    RestoreAdvanceBalance();
                    DeleteExpenseReport();
                    // Tax detail rows go only when an approver discarded the report, and only for
                    // the expense ids in ExpenseReportItems.
                    if (ExpenseReportStatusID.Equals("RM") || ExpenseReportStatusID.Equals("RF") || ExpenseReportStatusID.Equals("RMT"))
                    {
                        DeleteExpenseReportTaxDetail();
                    }
                    OutputField = "true";
                    break;
                case ExpenseReportAction.AddComment:
                    // Writes Comments[ExpenseReportID] plus a carriage return as the report's
                    // whole Comments value; earlier text is not kept by this statement.
                    InsertComments();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.RejectReport:
                    // Maps S to RM, ST to RMT and PF to RF; any other code passes through
                    // unchanged to both updates below.
                    switch (ExpenseReportStatusID)
                    {
                        case "S":
                            ExpenseReportStatusID = "RM";
                            break;
                        case "ST":
                            ExpenseReportStatusID = "RMT";
                            break;
                        case "PF":
                            ExpenseReportStatusID = "RF";
                            break;
                    }

                    // Runs before the status update because it copies the report's current
                    // Comments into each expense Reason; the status update then prepends the same
                    // comment to the report. Example: comment "No receipt" with existing "Trip"
                    // gives each expense and the report "No receipt", CR, "Trip", instead of the
                    // comment twice on the expenses.
                    RejectExpenseReport();
                    UpdateExpenseReportStatus();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.RejectReportItems:
                    // Detaches the listed expenses, drops their attachments and tax rows, rebuilds
                    // category totals, updates the owner's advance balance, and recomputes the
                    // report total, in that order.
                    RejectExpenseReportItems();
                    RemoveAttachmentAssociation();
                    DeleteExpenseReportTaxDetail();
                    DeleteExpenseReportCategoryTotal();
                    CalculateExpenseReportCategoryTotal();
                    RestoreAdvanceBalance();
                    CalculateExpenseReportTotal();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.Approve:
                    // Moves one step along S, ST, PF, A; any other code is written unchanged.
                    // Example: "ST" becomes "PF", whose SQL records ManagerID in
                    // ThresholdManagerId and on every expense of the report.
                    switch (ExpenseReportStatusID)
                    {
                        case "S":
                            ExpenseReportStatusID = "ST";
                            break;
                        case "ST":
                            ExpenseReportStatusID = "PF";
                            break;
                        case "PF":
                            ExpenseReportStatusID = "A";
                            break;
                    }
                    // The status is written before ProcessExpenseApproval runs, so the procedure
                    // sees the new code.
                    UpdateExpenseReportStatus();
                    UpdateExpenseApprover();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.Modify:
                    // Same recalculation chain as RejectReportItems, but ModifyExpenseReport also
                    // clears the approval fields, attachment mappings stay, and no push
                    // notification is sent.
                    ModifyExpenseReport();
                    DeleteExpenseReportTaxDetail();
                    DeleteExpenseReportCategoryTotal();
                    CalculateExpenseReportCategoryTotal();
                    RestoreAdvanceBalance();
                    CalculateExpenseReportTotal();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.ManagerCheck:

                    // Each defined approver type sets OutputField to "true" whatever the check
                    // found; only an ApproverType outside the enum gives "false".
                    switch (ApproverType)
                    {
                        case ExpenseReportApproverType.IsFinance:
                            CheckIsFinance();
                            OutputField = "true";
                            break;
                        case ExpenseReportApproverType.IsManager:
                            CheckIsManager();
                            OutputField = "true";
                            break;
                        case ExpenseReportApproverType.IsThreshold:
                            CheckIsThreshold();
                            OutputField = "true";
                            break;
                        case ExpenseReportApproverType.AllLevels:
                            CheckIsApprover();
                            OutputField = "true";
                            break;
                        default:
                            OutputField = "false";
                            break;
                    }
                    break;
                case ExpenseReportAction.UpdateApprovers:
                    // Re-runs approval routing for the report without changing its status.
                    UpdateExpenseApprover();
                    OutputField = "true";
                    break;
                case ExpenseReportAction.AddExpenseItems:
                case ExpenseReportAction.RemoveExpenseItems:
                    // Both actions share one handler, which reads Action again to choose the add
                    // or remove SQL.
                    InternalUpdateDraftExpenseReportExpensesCollection();
                    OutputField = "true";
                    break;
                default:
                    OutputField = "false";
                    break;

            }
        }

        /// <summary>
        /// Chooses one SQL batch per status code and then raises a push notification for approved
        /// or rejected codes. Codes A, PF, S and ST also update every Expense row of the report;
        /// the rejection codes prepend the comment to the report's Comments with a carriage return.
        /// </summary>
        private void UpdateExpenseReportStatus()
        {
            string sqlComm = string.Empty;

            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            switch (ExpenseReportStatusID)
            {
                // Final step: the acting user is stored as FinanceId, and every expense of the
                // report takes status A and that approver.
                case "A":
                    sqlComm = @"UPDATE	ExpenseReport 
                            SET		FinanceId = @ManagerId 
		                            , FinanceActionDate = GETDATE()		
		                            , ExpenseReportStatusId = @ExpenseReportStatusId 
		                            , UpdatedBy = @UpdatedBy 
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID 

                            UPDATE	Expense 
                            SET		SubmittedForApproval = 0x1
		                            , ApprovalStatus = @ExpenseReportStatusId
		                            , ApprovalStatusDate = GETDATE()
		                            , ApproverResourceId =  @ManagerId
		                            , UpdatedBy =  @UpdatedBy
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportId = @ExpenseReportID";
                    break;
                // Reached when ST is approved: the acting user becomes ThresholdManagerId and the
                // approver on every expense.
                case "PF":
                    sqlComm = @"UPDATE	ExpenseReport 
                            SET		ThresholdManagerId = @ManagerId 
		                            , ThresholdActionDate = GETDATE() 
		                            , ExpenseReportStatusId = @ExpenseReportStatusId 
		                            , UpdatedBy = @UpdatedBy 
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID 

                            UPDATE	Expense 
                            SET		SubmittedForApproval = 0x1
		                            , ApprovalStatus = @ExpenseReportStatusId
		                            , ApprovalStatusDate = GETDATE()
		                            , ApproverResourceId =  @ManagerId
		                            , UpdatedBy =  @UpdatedBy
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportId = @ExpenseReportID";
                    break;
                // Updates only the status and audit columns; no approver column and no expense row
                // changes.
                case "R":
                    sqlComm = @"UPDATE	ExpenseReport 
                            SET		ExpenseReportStatusId = @ExpenseReportStatusId 
		                            , UpdatedBy = @UpdatedBy 
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID";
                    break;
                // RF, RM and RMT each set a different approver column and date, then prepend
                // @Comments and CHAR(13) to the stored Comments.
                case "RF":
                    sqlComm = @"UPDATE	ExpenseReport 
                            SET		FinanceId = @ManagerId 
		                            , FinanceActionDate = GETDATE() 
		                            , ExpenseReportStatusId = @ExpenseReportStatusId 
		                            , Comments = @Comments + CHAR(13) + Comments 
		                            , UpdatedBy = @UpdatedBy 
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID";
                    break;
                case "RM":
                    sqlComm = @"UPDATE	ExpenseReport 
                        SET		ManagerId = @ManagerId 
                    		    , ManagerActionDate = GETDATE() 
                    		    , ExpenseReportStatusId = @ExpenseReportStatusId 
                    		    , Comments = @Comments + CHAR(13) + Comments 
                    		    , UpdatedBy = @UpdatedBy 
                    		    , UpdatedOn = GetDate() 
                        WHERE	ExpenseReportID = @ExpenseReportID";
                    break;
                case "RMT":
                    sqlComm = @"UPDATE	ExpenseReport 
                        SET		ThresholdManagerId = @ManagerId 
                    		    , ThresholdActionDate = GETDATE() 
                    		    , ExpenseReportStatusId = @ExpenseReportStatusId 
                    		    , Comments = @Comments + CHAR(13) + Comments 
                    		    , UpdatedBy = @UpdatedBy 
                    		    , UpdatedOn = GetDate() 
                        WHERE	ExpenseReportID = @ExpenseReportID";
                    break;
                // The Comments assignment is inserted only when the dictionary has an entry, which
                // keeps the SQL in step with the @Comments parameter added below; the acting user
                // is stored as SubmittedBy and the expense rows are flagged as submitted.
                case "S":
                    sqlComm = string.Format(@"UPDATE	ExpenseReport 
                            SET		SubmittedBy = @ManagerId 
                    		        , ResourceSubmitDate = GETDATE() 
                    		        , ExpenseReportStatusId = @ExpenseReportStatusId 
                            {0} 
                    		        , UpdatedBy = @UpdatedBy 
                    		        , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID 

                            UPDATE	Expense 
                            SET		SubmittedForApproval = 0x1
                    		        , ApprovalStatus = @ExpenseReportStatusId
                    		        , UpdatedBy =  @UpdatedBy
                    		        , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportId = @ExpenseReportID", this.Comments.Count > 0 ? ", Comments = @Comments" : String.Empty
                    );
                    break;
                case "D":
                    // Same as S for the report row, but leaves the Expense rows untouched.
                    sqlComm = string.Format(@"UPDATE	ExpenseReport 
                            SET		SubmittedBy = @ManagerId 
                    		        , ResourceSubmitDate = GETDATE() 
                    		        , ExpenseReportStatusId = @ExpenseReportStatusId 
                                    {0}
                    		        , UpdatedBy = @UpdatedBy 
                    		        , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID", this.Comments.Count > 0 ? ", Comments = @Comments" : String.Empty
                    );
                    break;
                case "ST":
                    // Reached when S is approved: the acting user is stored as ManagerId with
                    // ManagerActionDate, and every expense takes ST with that approver.
                    sqlComm = @"UPDATE	ExpenseReport 
                            SET		ManagerId = @ManagerId 
                    		        , ManagerActionDate = GETDATE()	
                    		        , ExpenseReportStatusId = @ExpenseReportStatusId 
                    		        , UpdatedBy = @UpdatedBy 
                    		        , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportID = @ExpenseReportID 

                            UPDATE	Expense 
                            SET		SubmittedForApproval = 0x1
                    		        , ApprovalStatus = @ExpenseReportStatusId
                    		        , ApprovalStatusDate = GETDATE()
                    		        , ApproverResourceId =  @ManagerId
                    		        , UpdatedBy =  @UpdatedBy
                    		        , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportId = @ExpenseReportID";
                    break;

                default:
                    // Unknown codes leave the SQL empty, so the method returns below without a
                    // database call or notification.
                    OutputField = "false";
                    break;

            }


            if (sqlComm.Length == 0)
                return;

            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, sqlComm))
            {
                dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, ManagerID);
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportStatusId", DbType.String, ExpenseReportStatusID);
                // UpdatedBy is the logged-in user from the CSLA global context, parsed as a Guid.
                dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);

                // Only the first comment value is bound, whatever its key, because the loop breaks
                // after one; the rejection codes use @Comments unconditionally, so callers must
                // supply at least one comment for them.
                if (Comments.Count > 0)
                {
                    foreach (KeyValuePair<Guid, string> comment in Comments)
                    {
                        dbCommon.AddInParameter(dbCMD, "@Comments", DbType.String, comment.Value);
                        break;
                    }
                }
                dbCommon.ExecuteNonQuery(dbCMD);
            }

            // Notifications go to ExpenseReportOwner only after the update has run: A raises an
            // approved notice, and RF, RM and RMT a rejected one.
            switch (ExpenseReportStatusID)
            {
                case "A":
                    {
                        var notificationFactory = new ExpenseReportApprovedPushNotification();
                        notificationFactory.Create(new ExpenseReportEventInfo
                        {
                            ExpenseReportId = this.ExpenseReportID,
                            ResourceId = this.ExpenseReportOwner
                        });
                    }
                    break;
                case "RF":
                case "RM":
                case "RMT":
                    {
                        var notificationFactory = new ExpenseReportRejectedPushNotification();
                        notificationFactory.Create(new ExpenseReportEventInfo
                        {
                            ExpenseReportId = this.ExpenseReportID,
                            ResourceId = this.ExpenseReportOwner
                        });
                    }
                    break;
            }
        }

        /// <summary>
        /// This method checks if there are no errors in the validation of the expense attachment policy
        /// </summary>
        /// <returns>boolean value if the validation has passed</returns>
        private bool ValidateExpenseAttachment()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            System.Text.StringBuilder sqlComm = new System.Text.StringBuilder(100);
            sqlComm.Append("Select EA.* from Expense exp INNER JOIN FT_ValidateExpenseAttachment(@ResourceId, 'RPT') EA on exp.ExpenseId=EA.ExpenseId ");
            sqlComm.Append("and exp.ExpenseReportID=@ExpenseReportID and EA.AttachStatus <> 0");
            sqlComm.Append("LEFT OUTER JOIN ExpenseAttachmentMapping eam on exp.ExpenseId=eam.ExpenseId ");
            sqlComm.Append("Where eam.ExpenseAttachmentId IS NULL");

            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, sqlComm.ToString()))
            {
                dbCommon.AddInParameter(dbCMD, "@ResourceId", DbType.Guid, ExpenseReportOwner);
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);

                using (CPSafeDataReader _dr = new CPSafeDataReader(dbCommon.ExecuteReader(dbCMD)))
                {
                    // One row is enough to fail, so the reader is not drained.
                    if (_dr.Read())
                        //one or more expense are missing attachment
                        return false;

                    return true;
                }
            }
        }

        /// <summary>
        /// Process Tax Details for Expense Report approver
        /// This stores the recoverable tax details of the report's expenses for future approval
        /// </summary>
        private void ProcessTaxDetails()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @"INSERT INTO ExpenseReportTaxDetail 
                        ( 
	                        ExpenseReportId 
	                        , ExpenseId 
	                        , TaxCode 
	                        , TaxCodeId 
	                        , TaxRateId 
	                        , ExpenseGLAId 
	                        , TaxAmount 
                        ) 
                        SELECT	@ExpenseReportID 
		                        , ExpenseId 
		                        , TaxCode 
		                        , TaxCodeId 
		                        , TaxRateId 
		                        , ExpenseGLAId 
		                        , TaxAmount 
                        FROM	dbo.FT_RecoverableTaxForExRpt( @ExpenseReportID ) erptax
                        WHERE   erptax.ExpenseId NOT IN (SELECT ExpenseId FROM ExpenseReportTaxDetail WHERE ExpenseReportId = @ExpenseReportID)"))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                dbCommon.ExecuteNonQuery(dbCMD);
            }
        }

        /// <summary>
        /// Updates every expense on the report, not only the listed ones: they become editable and
        /// rejected, and their Reason is the new comment, a carriage return, then the report's
        /// current Comments; Comments must contain a key equal to ExpenseReportID.
        /// </summary>
        private void RejectExpenseReport()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @" UPDATE	Expense 
                         SET	Editable = 0x1 
 		                        , SubmittedForApproval = 0x0 
 		                        , ApprovalStatus = @ExpenseReportStatusId 
 		                        , ApprovalStatusDate = GETDATE() 
     	                        , ApproverResourceId = @ManagerID 
 		                        , Rejected = 0x1 
 		                        , RejectedOn = GETDATE() 
 		                        , RejectedBy = @ManagerID 
 		                        , Reason = @Comments + CHAR(13) + (SELECT Comments FROM ExpenseReport WITH (NOLOCK) WHERE ExpenseReportID = @ExpenseReportId ) 
 		                        , UpdatedBy = @UpdatedBy 
 		                        , UpdatedOn = GetDate() 
                         WHERE	ExpenseReportId = @ExpenseReportId"))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportStatusId", DbType.String, this.ExpenseReportStatusID);
                dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, this.ManagerID);
                dbCommon.AddInParameter(dbCMD, "@Comments", DbType.String, Comments[ExpenseReportID]);
                dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);

                dbCommon.ExecuteNonQuery(dbCMD);
            }

            // Audit rows are written only for listed items whose flag is true, even though the
            // update above covered every expense of the report.
            foreach (KeyValuePair<Guid, Boolean> expenseItem in ExpenseReportItems)
            {
                if (expenseItem.Value)
                {
                    InsertExpenseAuditTrace(expenseItem.Key);
                }
            }
        }

        private void RemoveAttachmentAssociation()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            using (SqlConnection sqlConn = (SqlConnection)dbCommon.CreateConnection())
            {
                sqlConn.Open();

                using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @"DELETE FROM ExpenseAttachmentMapping
                            WHERE ExpenseId = @ExpenseId
                                AND EntityType = 'RPT'"))
                {
                    dbCMD.Connection = sqlConn;
                    foreach (KeyValuePair<Guid, Boolean> expenseItem in ExpenseReportItems)
                    {
                        dbCommon.AddInParameter(dbCMD, "@ExpenseId", DbType.Guid, expenseItem.Key);
                        dbCMD.ExecuteNonQuery();
                        dbCMD.Parameters.Clear();
                    }

                    // The second statement deletes every ExpenseAttachment row left without any
                    // mapping, not only those freed by this call.
                    dbCMD.CommandText = @"DELETE FROM ExpenseAttachment
                            WHERE NOT EXISTS
                            (
                                SELECT 1
                                FROM ExpenseAttachmentMapping eam
                                WHERE ExpenseAttachment.ExpenseAttachmentId = eam.ExpenseAttachmentId
                            )";
                    dbCMD.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// For each listed expense, detaches it from the report (ExpenseReportId set to null),
        /// marks it editable and rejected with that expense's own comment, and records the acting
        /// user as rejecter and approver; Comments needs a key for every listed expense id.
        /// </summary>
        private void RejectExpenseReportItems()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            using (SqlConnection sqlConn = (SqlConnection)dbCommon.CreateConnection())
            {
                sqlConn.Open();

                using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @"UPDATE	Expense 
                        SET		Editable = 0x1 
		                        , SubmittedForApproval = 0x0 
		                        , ApprovalStatus = @ExpenseReportStatusId 
		                        , ApprovalStatusDate = GETDATE() 
    	                        , ApproverResourceId = @ManagerID 
                                , ExpenseReportId = null 
		                        , Rejected = 0x1 
		                        , RejectedOn = GETDATE() 
		                        , RejectedBy = @ManagerID 
		                        , Reason = @Comments 
		                        , UpdatedBy = @UpdatedBy 
		                        , UpdatedOn = GetDate() 
                        WHERE	ExpenseId = @ExpenseId"))
                {
                    dbCMD.Connection = sqlConn;
                    foreach (KeyValuePair<Guid, Boolean> expenseItem in ExpenseReportItems)
                    {
                        // Parameters are added afresh on every pass because they are cleared after
                        // each execution.
                        dbCommon.AddInParameter(dbCMD, "@ExpenseReportStatusId", DbType.String, ExpenseReportStatusID);
                        dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, ManagerID);
                        dbCommon.AddInParameter(dbCMD, "@Comments", DbType.String, Comments[expenseItem.Key]);
                        dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        dbCommon.AddInParameter(dbCMD, "@ExpenseID", DbType.Guid, expenseItem.Key);

                        if (expenseItem.Value)
                        {
                            // The audit row is written through its own database command before
                            // this expense's update runs on the shared connection.
                            InsertExpenseAuditTrace(expenseItem.Key);
                        }

                        dbCMD.ExecuteNonQuery();
                        dbCMD.Parameters.Clear();
                    }
                }
            }

            // One line-items notification is sent per call, after the loop, even when the
            // dictionary was empty.
            var notificationFactory = new ExpenseReportLineItemsRejectedPushNotification();
            notificationFactory.Create(new ExpenseReportEventInfo
            {
                ExpenseReportId = this.ExpenseReportID,
                ResourceId = this.ExpenseReportOwner
            });
        }

        private void DeleteExpenseReportCategoryTotal()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // Removes all category total rows of the report; every caller of
            // CalculateExpenseReportCategoryTotal deletes them earlier in the same branch.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @"DELETE ExpenseReportCategoryTotals WHERE ExpenseReportId = @ExpenseReportId"))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);

                dbCommon.ExecuteNonQuery(dbCMD);
            }
        }

        private void CalculateExpenseReportCategoryTotal()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();
            // The COM_AddExpenseCategoryTotal stored procedure builds the report's category
            // totals.
            DbCommand dbExecCommand = CPUtilities.GetStoredProcCommand(dbCommon, "COM_AddExpenseCategoryTotal");

            dbCommon.AddInParameter(dbExecCommand, "@ExpenseReportID", DbType.Guid, ExpenseReportID);

            dbCommon.ExecuteNonQuery(dbExecCommand);
        }

        private void DeleteExpenseReport()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();
            // The delete procedure also receives the logged-in user as @UpdatedBy.
            DbCommand dbExecCommand = CPUtilities.GetStoredProcCommand(dbCommon, "daExpenseReport_Delete");

            dbCommon.AddInParameter(dbExecCommand, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
            dbCommon.AddInParameter(dbExecCommand, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            dbCommon.ExecuteNonQuery(dbExecCommand);
        }

        private void ModifyExpenseReport()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();
            // A new command per expense returns it to editable, clears approval status, date,
            // approver and report link, and marks it rejected with that expense's comment.
            foreach (KeyValuePair<Guid, Boolean> expenseItem in ExpenseReportItems)
            {
                using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(
                    dbCommon, @"UPDATE	Expense 
                        SET		Editable = 0x1 
		                        , SubmittedForApproval = 0x0 
		                        , ApprovalStatus = null 
		                        , ApprovalStatusDate = null 
		                        , ApproverResourceId = null 
		                        , ExpenseReportId = null 
		                        , Rejected = 0x1 
		                        , RejectedOn = GETDATE() 
		                        , RejectedBy = @ManagerID 
		                        , Reason = @Comments 
		                        , UpdatedBy = @UpdatedBy 
		                        , UpdatedOn = GetDate() 
                        WHERE	ExpenseId = @ExpenseID"))
                {
                    dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, ManagerID);
                    dbCommon.AddInParameter(dbCMD, "@Comments", DbType.String, Comments[expenseItem.Key]);
                    dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    dbCommon.AddInParameter(dbCMD, "@ExpenseID", DbType.Guid, expenseItem.Key);
                    dbCommon.ExecuteNonQuery(dbCMD);
                    dbCMD.Parameters.Clear();
                }

                // An audit trace is written after the update only for expenses flagged true.
                if (expenseItem.Value)
                {
                    InsertExpenseAuditTrace(expenseItem.Key);
                }
            }
        }

        private void DeleteExpenseReportTaxDetail()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // Deletes tax rows only for the listed expense ids under this report; an empty
            // dictionary deletes nothing.
            foreach (KeyValuePair<Guid, Boolean> expenseItem in ExpenseReportItems)
            {
                using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(
                    dbCommon, @"DELETE ExpenseReportTaxDetail WHERE ExpenseReportId = @ExpenseReportID AND ExpenseId = @ExpenseID "))
                {
                    dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                    dbCommon.AddInParameter(dbCMD, "@ExpenseID", DbType.Guid, expenseItem.Key);
                    dbCommon.ExecuteNonQuery(dbCMD);
                    dbCMD.Parameters.Clear();
                }
            }
        }

        private void InsertComments()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // Comments are replaced rather than appended, so the report holds only the latest text
            // followed by a carriage return.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @"UPDATE	ExpenseReport 
                        SET		Comments =  @Comments + CHAR(13) 
                        WHERE	ExpenseReportId = @ExpenseReportId"))
            {
                dbCommon.AddInParameter(dbCMD, "@Comments", DbType.String, Comments[ExpenseReportID]);
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);

                dbCommon.ExecuteNonQuery(dbCMD);
            }
        }

        private void InsertExpenseAuditTrace(Guid expenseID)
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // Each trace row gets a fresh Guid and the fixed 'REJECT' detail; the reason text
            // itself lives in Expense.Reason, set by the calling update.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, @"INSERT INTO ExpenseAudit 
                        ( 
            	            ExpenseAuditId 
            	            , ExpenseID 
            	            , Trace 
            	            , Details 
            	            , CreatedBy 
            	            , CreatedOn 
                        ) 
                        VALUES 
                        (
            	            @NewID 
            	            , @ExpenseID 
            	            , '<trace name=""Reject reason"" caption=""Reject reason:""/>' 
            	            , 'REJECT' 
            	            , @UpdatedBy 
            	            ,GETDATE()
                        )"))
            {
                dbCommon.AddInParameter(dbCMD, "@NewID", DbType.Guid, Guid.NewGuid());
                dbCommon.AddInParameter(dbCMD, "@ExpenseID", DbType.Guid, expenseID);
                dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                dbCommon.ExecuteNonQuery(dbCMD);
            }
        }

        private void RestoreAdvanceBalance()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // The subquery yields a row only when the report has Advance above zero or a returned
            // currency. Returned amount is ReturnCash, or ReturnedCurrencyAmount when ReturnCash
            // is null or zero. Example: Advance 200, returned currency set, ReturnCash 0,
            // ReturnedCurrencyAmount 50 gives 50 + 200 + Advancebalance. With no qualifying row
            // the outer ISNULL keeps the balance, turning null into 0.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon,
                @"UPDATE Resourcepayroll 
                        SET    Advancebalance = isNull( 
								( 
									SELECT		
										case 
											when E.Returnedcurrency IS NOT NULL then 
												case 
													when ISNULL(E.Returncash,0) = 0 then ISNULL(E.Returnedcurrencyamount, 0) 
													else ISNULL(E.Returncash,0) 
												end 
											else 
												0 
										end  
										+ Isnull(E.Advance,0) 
										+ isNull(Advancebalance, 0)  
									FROM   Expensereport E WITH (NOLOCK) 
									WHERE  E.Expensereportid = @ExpenseReportID 
									   AND ( 
											E.Advance > 0 
											OR  
											E.Returnedcurrency IS NOT NULL 
										) 
								) 
								, 
								isNull(Advancebalance, 0) 
							) 
                       , Updatedby = @UpdatedBy 
                       , Updatedon = Getdate() 
                        where	ResourceId = @ResourceID"))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                dbCommon.AddInParameter(dbCMD, "@ResourceID", DbType.Guid, ExpenseReportOwner);
                dbCommon.ExecuteNonQuery(dbCMD);
            }

            // Evicts the owner's cached resource info so later reads load the updated advance
            // balance.
            MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, ExpenseReportOwner), CacheRegion.ResourcesProjectsAndActivities, true);
        }

        private void CalculateExpenseReportTotal()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();
            // The UpdateExpenseReportTotal procedure takes both the report and the owner's
            // resource id.
            DbCommand dbExecCommand = CPUtilities.GetStoredProcCommand(dbCommon, "UpdateExpenseReportTotal");

            dbCommon.AddInParameter(dbExecCommand, "@ExpenseReportID", DbType.Guid, this.ExpenseReportID);
            dbCommon.AddInParameter(dbExecCommand, "@ResourceId", DbType.Guid, ExpenseReportOwner);
            dbCommon.ExecuteNonQuery(dbExecCommand);
        }

        /// <summary>
        /// Read the SQL
        /// </summary>
        /// <returns>is manager flag</returns>
        private bool CheckIsManager()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // Uses the ExpenseApproverRecords query: true when ManagerID is recorded as an
            // approver on this report.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, IsExpenseApprover))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, ManagerID);

                using (CPSafeDataReader _dr = new CPSafeDataReader(dbCommon.ExecuteReader(dbCMD)))
                {
                    // The result is kept in Found as well as returned, because the IsApprover
                    // factory exposes only Found.
                    Found = _dr.Read();
                }
            }
            return Found;
        }

        /// <summary>
        /// Read the SQL
        /// </summary>
        /// <returns>is finance flag</returns>
        private bool CheckIsFinance()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // True when ManagerID holds a role that MultiPurposeRoles links, through its id, to
            // the report's WorkGroupId.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, IsFinanceApprover))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, ManagerID);

                using (CPSafeDataReader _dr = new CPSafeDataReader(dbCommon.ExecuteReader(dbCMD)))
                {
                    Found = _dr.Read();
                }
            }
            return Found;
        }

        /// <summary>
        /// Read the SQL
        /// </summary>
        /// <returns>is threshold flag</returns>
        private bool CheckIsThreshold()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // True when ManagerID holds the role set as ThresholdExpenseApproverId on the report's
            // workgroup.
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, IsThresholdApprover))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, ManagerID);

                using (CPSafeDataReader _dr = new CPSafeDataReader(dbCommon.ExecuteReader(dbCMD)))
                {
                    Found = _dr.Read();
                }
            }
            return Found;
        }

        /// <summary>
        /// Check if approver is on any approver leval on report or items of report.
        /// </summary>
        /// <returns>Running result</returns>
        private bool CheckIsApprover()
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            // UNION drops duplicate rows, so the combined query returns at most one row, and any
            // single match among the three queries makes Found true.
            string s = $"{IsExpenseApprover} UNION {IsFinanceApprover} UNION {IsThresholdApprover}";
            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, s))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, this.ExpenseReportID);
                dbCommon.AddInParameter(dbCMD, "@ManagerId", DbType.Guid, this.ManagerID);

                using (CPSafeDataReader _dr = new CPSafeDataReader(dbCommon.ExecuteReader(dbCMD)))
                {
                    Found = _dr.Read();
                }
            }
            return Found;
        }

        /// <summary>
        /// Processes the approval of the expense report through ProcessExpenseApproval and notifies the owners of approved reports
        /// </summary>
        /// <param name="expenseReportId">Expense Report Identification</param>
        /// <param name="fromReport">are we approving from the report or from within the expense window</param>
        private void UpdateExpenseApprover(Guid? expenseReportId = null, bool? fromReport = null)
        {
            SqlDatabase dbCommon = CPUtilities.CreateDatabase();
            DbCommand dbExecCommand = CPUtilities.GetStoredProcCommand(dbCommon, "ProcessExpenseApproval");

            dbCommon.AddInParameter(dbExecCommand, "@ExpReportID", DbType.Guid, expenseReportId.GetValueOrDefault(this.ExpenseReportID));
            dbCommon.AddInParameter(dbExecCommand, "@FromReport", DbType.Boolean, fromReport.GetValueOrDefault(true));
            using (var dr = new CPSafeDataReader(dbCommon.ExecuteReader(dbExecCommand)))
            {
                // do/while reads the first result set before asking for the next, so rows in every
                // result set the procedure returns are checked.
                do
                {
                    while (dr.Read())
                    {
                        if (dr.GetString("ExpenseReportStatusID").Equals("A"))
                        {
                            var notificationFactory = new ExpenseReportApprovedPushNotification();
                            notificationFactory.Create(new ExpenseReportEventInfo
                            {
                                ExpenseReportId = dr.GetGuid("ExpenseReportId"),
                                ResourceId = dr.GetGuid("ResourceId")
                            });
                        }
                    }
                }
                while (dr.NextResult());
            }
        }

        /// <summary>
        /// Internal Update Draft Expense Report Expenses Collection
        /// </summary>
        private void InternalUpdateDraftExpenseReportExpensesCollection()
        {
            // An empty dictionary returns before any database work, including the totals
            // recalculation.
            if (ExpenseReportItems.Count == 0)
            {
                return;
            }

            string @sqlComm = "";
            // Quotes each key for the IN list. Example: two ids a and b become 'a','b',
            // substituted for {0} by String.Format below.
            string expenseItems = string.Join(",", ExpenseReportItems.Keys.Select(x => string.Format("'{0}'", x)));

            switch (Action)
            {
                case ExpenseReportAction.AddExpenseItems:
                    // Adding only tags expenses that belong to no report yet, locking them and
                    // setting status 'D'.
                    @sqlComm = @"-- Tag expense records
                            UPDATE	Expense 
                            SET		Editable = 0x0 
		                            , SubmittedForApproval = 0x0 
		                            , ApprovalStatus = 'D' 
		                            , ExpenseReportId = @ExpenseReportId 
		                            , UpdatedBy = @UpdatedBy 
		                            , UpdatedOn = GetDate() 
                            WHERE	ExpenseReportId IS NULL
		                            AND ExpenseId IN ({0})";
                    break;
                case ExpenseReportAction.RemoveExpenseItems:
                    // Removing only untags expenses that are in this report with status 'D',
                    // making them editable and clearing approval fields.
                    @sqlComm = @"-- Untag expense records
                            UPDATE	Expense 
                            SET		Editable = 0x1 
		                            , SubmittedForApproval = 0x0 
		                            , ApprovalStatus = null 
		                            , ApprovalStatusDate = null 
		                            , ApproverResourceId = null 
		                            , ExpenseReportId = null 
		                            , UpdatedBy = @UpdatedBy 
		                            , UpdatedOn = GetDate() 
                            WHERE	ApprovalStatus = 'D'
		                            AND ExpenseReportId = @ExpenseReportID 
		                            AND ExpenseId IN ({0})";
                    break;
            }

            // Guards the case of any other action reaching this method, which leaves the SQL
            // empty.
            if (@sqlComm == String.Empty)
            {
                return;
            }

            SqlDatabase dbCommon = CPUtilities.CreateDatabase();

            using (DbCommand dbCMD = CPUtilities.GetSqlStringCommand(dbCommon, String.Format(@sqlComm, expenseItems)))
            {
                dbCommon.AddInParameter(dbCMD, "@ExpenseReportID", DbType.Guid, ExpenseReportID);
                // UpdatedBy is the owner, which the factory sets to the logged-in user.
                dbCommon.AddInParameter(dbCMD, "@UpdatedBy", DbType.Guid, ExpenseReportOwner);

                dbCommon.ExecuteNonQuery(dbCMD);
            }

            // After the tag change, the listed expenses lose attachment mappings and tax rows,
            // category totals are cleared, tax is snapshotted again for the report's current
            // expenses, and totals are rebuilt.
            RemoveAttachmentAssociation();
            DeleteExpenseReportTaxDetail();
            DeleteExpenseReportCategoryTotal();
            ProcessTaxDetails();
            CalculateExpenseReportCategoryTotal();
            CalculateExpenseReportTotal();
        }
        #endregion
    }
}
