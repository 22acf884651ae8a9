/*
 * Runs one status-changing stored procedure operation for an invoice or credit note and hands back
 * whatever output values that procedure returns. Each static factory checks CanExecuteCommand,
 * fills only the managed properties its operation reads, sets CommandType, and then calls
 * DataPortal_Execute on the new instance. DataPortal_Execute switches on CommandType. Every branch
 * sends the logged-in user's id from the CSLA GlobalContext and copies any output parameters into
 * bReturn, iReturn or sReturn, which the caller reads from the returned object. Most branches let
 * the Enterprise Library Database object supply the connection. AddCreditNoteHistory runs inside a
 * transaction the caller owns, and CommitInvoice opens its own connection and transaction around
 * two procedures.
 */
using System;
using System.Text;

using Csla;
using Albezo.CommonServices.BO;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Transactions;
using System.Security;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Each instance carries a single operation. Properties its factory does not set keep their
    /// defaults (Guid.Empty or null) and are not read by that operation's branch, so one instance
    /// cannot be reused for a second operation without resetting CommandType and the inputs that
    /// branch needs.
    /// </summary>
    [Serializable()]
    public class UpdateStatusCommand : CPCommandBase<UpdateStatusCommand>
    {




            private static string rejectStatus = "D";

        /// <summary>
        /// Check execute permissions for the requested operation.
        /// </summary>
        /// <remarks>Method is static - does not rely on an instance.</remarks>
        public static bool CanExecuteCommand()
        { 
            // Every factory method checks this before building a command, so a permission rule
            // added here covers all sixteen operations at once. As written it returns true for any
            // caller, so the SecurityException in the factories is not reached.
            return true;
        }


        /// <summary>
        /// Each value has exactly one factory method and one case in DataPortal_Execute, and the
        /// two reject values share a case. A new value needs both a factory and a case, because the
        /// switch has no default and an unmatched value would silently do nothing.
        /// </summary>
        public enum CreditNoteStatusCommandType
        {
            AddCreditNoteHistory,
            SubmitCreditNoteForApproval,
            ApproveCreditNote,
            SendCreditNoteToDraft,
            DiscardCreditNote,
            RejectCreditNote,
            CommitCreditNote,
            SubmitInvoiceForApproval,
            SendInvoiceToDraft,
            DiscardInvoice,
            CommitInvoice,
            UpdateInvoiceNumber,
            RejectInvoice,
            SendInvoice,
            ArchiveInvoice,
            ClearInvoiceHtml
        }

        /// <summary>
        /// This is private, so only the factory methods choose the operation. It is held through
        /// ReadProperty and LoadProperty like the other inputs, so it travels with the object's
        /// managed field data.
        /// </summary>
        private CreditNoteStatusCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        public static readonly PropertyInfo<CreditNoteStatusCommandType> CommandTypeProperty = RegisterProperty<CreditNoteStatusCommandType>(c => c.CommandType);



        /// <summary>
        /// This is read by the AddCreditNoteHistory, SubmitCreditNoteForApproval,
        /// ApproveCreditNote, CommitCreditNote, SendCreditNoteToDraft and DiscardCreditNote
        /// branches. RejectCreditNote stores its id in InvoiceID instead, because the shared reject
        /// branch reads only InvoiceID.
        /// </summary>
        public Guid CreditNoteID
        {
            get { return ReadProperty(CreditNoteIDProperty); }
            set { LoadProperty(CreditNoteIDProperty, value); }
        }

        public static readonly PropertyInfo<Guid> CreditNoteIDProperty = RegisterProperty<Guid>(p => p.CreditNoteID);


        /// <summary>
        /// Only AddCreditNoteHistory and the two reject branches send this value. The other status
        /// changes pass fixed literals inside DataPortal_Execute and ignore this property.
        /// </summary>
        public string Status
        {
            get { return ReadProperty(StatusProperty); }
            set { LoadProperty(StatusProperty, value); }
        }

        public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(p => p.Status);


        public string InvoiceNumber
        {
            get { return ReadProperty(InvoiceNumberProperty); }
            set { LoadProperty(InvoiceNumberProperty, value); }
        }

        public static readonly PropertyInfo<string> InvoiceNumberProperty = RegisterProperty<string>(p => p.InvoiceNumber);


        public string StatusChangeReason
        {
            get { return ReadProperty(StatusChangeReasonProperty); }
            set { LoadProperty(StatusChangeReasonProperty, value); }
        }

        public static readonly PropertyInfo<string> StatusChangeReasonProperty = RegisterProperty<string>(p => p.StatusChangeReason);

        /// <summary>
        /// This is read only by the AddCreditNoteHistory branch, which takes both the connection
        /// and the transaction from it. The caller owns this transaction and must commit or roll it
        /// back; nothing in this class does either.
        /// </summary>
        public DbTransaction DBTransaction
        {
            get { return ReadProperty(DBTransactionProperty); }
            set { LoadProperty(DBTransactionProperty, value); }
        }

        public static readonly PropertyInfo<DbTransaction> DBTransactionProperty = RegisterProperty<DbTransaction>(p => p.DBTransaction);

        /// <summary>
        /// This is read by every invoice branch and by both reject branches, including
        /// RejectCreditNote, which passes a credit note id through it.
        /// </summary>
        public Guid InvoiceID
        {
            get { return ReadProperty(InvoiceIDProperty); }
            set { LoadProperty(InvoiceIDProperty, value); }
        }

        public static readonly PropertyInfo<Guid> InvoiceIDProperty = RegisterProperty<Guid>(p => p.InvoiceID);


        public bool bReturn
        {
            get { return ReadProperty(bReturnProperty); }
            set { LoadProperty(bReturnProperty, value); }
        }

        public static readonly PropertyInfo<bool> bReturnProperty = RegisterProperty<bool>(c => c.bReturn);


        public short iReturn
        {
            get { return ReadProperty(iReturnProperty); }
            set { LoadProperty(iReturnProperty, value); }
        }

        public static readonly PropertyInfo<short> iReturnProperty = RegisterProperty<short>(c => c.iReturn);


        public string sReturn
        {
            get { return ReadProperty(sReturnProperty); }
            set { LoadProperty(sReturnProperty, value); }
        }

        public static readonly PropertyInfo<string> sReturnProperty = RegisterProperty<string>(c => c.sReturn);



        #region Factory Methods

        /// <summary>
        /// The transaction must already be open on a live connection, because the branch borrows
        /// tx.Connection. Passing null makes DataPortal_Execute throw NullReferenceException before
        /// anything runs. The history row only becomes permanent when the caller commits tx.
        /// </summary>
        public static UpdateStatusCommand AddCreditNoteHistory(DbTransaction tx, Guid creditNoteId, string status, string statusChangeReason)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.CreditNoteID = creditNoteId;
            cmd.Status = status;
            cmd.StatusChangeReason = statusChangeReason;
            cmd.DBTransaction = tx;
            cmd.CommandType = CreditNoteStatusCommandType.AddCreditNoteHistory;
            // The factory calls DataPortal_Execute directly on the new instance rather than
            // through the CSLA DataPortal, so the database work runs in the calling process and
            // any exception reaches the caller unchanged. Every factory below follows this
            // pattern.
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// After return, sReturn holds the status code the procedure assigned, and bReturn is true
        /// when the credit note falls in a closed period.
        /// </summary>
        public static UpdateStatusCommand SubmitCreditNoteForApproval(Guid creditNoteId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.CreditNoteID = creditNoteId;
            cmd.CommandType = CreditNoteStatusCommandType.SubmitCreditNoteForApproval;
            cmd.DataPortal_Execute();

            return cmd;
        }

        public static UpdateStatusCommand ApproveCreditNote(Guid creditNoteId, string statusChangeReason)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.CreditNoteID = creditNoteId;
            cmd.StatusChangeReason = statusChangeReason;
            cmd.CommandType = CreditNoteStatusCommandType.ApproveCreditNote;
            cmd.DataPortal_Execute();

            return cmd;
        }

        public static UpdateStatusCommand RejectInvoice(Guid InvoiceId, string statusChangeReason)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = InvoiceId;
            cmd.StatusChangeReason = statusChangeReason;
            cmd.Status = rejectStatus;
            cmd.CommandType = CreditNoteStatusCommandType.RejectInvoice;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// The id is stored in InvoiceID, not CreditNoteID, because the shared reject branch reads
        /// InvoiceID. Only the "CN" type code tells the procedure that the id belongs to a credit
        /// note.
        /// </summary>
        public static UpdateStatusCommand RejectCreditNote(Guid InvoiceId, string statusChangeReason)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = InvoiceId;
            cmd.StatusChangeReason = statusChangeReason;
            cmd.Status = rejectStatus;
            cmd.CommandType = CreditNoteStatusCommandType.RejectCreditNote;
            cmd.DataPortal_Execute();

            return cmd;
        }

        public static UpdateStatusCommand CommitCreditNote(Guid creditNoteId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.CreditNoteID = creditNoteId;
            cmd.CommandType = CreditNoteStatusCommandType.CommitCreditNote;
            cmd.DataPortal_Execute();

            return cmd;
        }

        public static UpdateStatusCommand SubmitInvoiceForApproval(Guid invoiceId, string submitComments)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.StatusChangeReason = submitComments;
            cmd.CommandType = CreditNoteStatusCommandType.SubmitInvoiceForApproval;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// This, SendInvoice, ArchiveInvoice and ClearInvoiceHtml all call
        /// Invoice_UpdateInvoiceStatus. They differ only in the literal status code their branch
        /// sends, and none of them returns an output value.
        /// </summary>
        public static UpdateStatusCommand SendInvoiceToDraft(Guid invoiceId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.CommandType = CreditNoteStatusCommandType.SendInvoiceToDraft;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// The branch sends the literal code "S" for this invoice.
        /// </summary>
        public static UpdateStatusCommand SendInvoice(Guid invoiceId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.CommandType = CreditNoteStatusCommandType.SendInvoice;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// The branch sends the literal code "X" for this invoice.
        /// </summary>
        public static UpdateStatusCommand ArchiveInvoice(Guid invoiceId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.CommandType = CreditNoteStatusCommandType.ArchiveInvoice;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// Besides the number, the branch sends the session's Language and a flag computed from
        /// CompanyProfile, so both GlobalContext entries must be present.
        /// </summary>
        public static UpdateStatusCommand UpdateInvoiceNumber(Guid invoiceId, string invoiceNumber)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.InvoiceNumber = invoiceNumber;
            cmd.CommandType = CreditNoteStatusCommandType.UpdateInvoiceNumber;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// Only the invoice id is needed. The branch sends the fixed code "SUB" through the shared
        /// status procedure.
        /// </summary>
        public static UpdateStatusCommand ClearInvoiceHtml(Guid invoiceId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.CommandType = CreditNoteStatusCommandType.ClearInvoiceHtml;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// The invoice is removed through daInvoice_Delete. No result is copied to the return
        /// properties, so a failure shows up only as an exception.
        /// </summary>
        public static UpdateStatusCommand DiscardInvoice(Guid invoiceId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.CommandType = CreditNoteStatusCommandType.DiscardInvoice;
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// Only the credit note id and the logged-in user are sent. Invoice_SendCreditNoteToDraft
        /// decides the resulting status itself.
        /// </summary>
        public static UpdateStatusCommand SendCreditNoteToDraft(Guid creditNoteId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.CreditNoteID = creditNoteId;
            cmd.CommandType = CreditNoteStatusCommandType.SendCreditNoteToDraft;
            cmd.DataPortal_Execute();

            return cmd;
        }

        public static UpdateStatusCommand DiscardCreditNote(Guid creditNoteId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.CreditNoteID = creditNoteId;
            cmd.CommandType = CreditNoteStatusCommandType.DiscardCreditNote;
            cmd.DataPortal_Execute();

            return cmd;
        }

        public static UpdateStatusCommand CommitInvoice(Guid invoiceId)
        {
            if (!UpdateStatusCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            var cmd = new UpdateStatusCommand();
            cmd.InvoiceID = invoiceId;
            cmd.CommandType = CreditNoteStatusCommandType.CommitInvoice;
            cmd.DataPortal_Execute();

            return cmd;
        }


        #endregion

        #region Data Access
        /// <summary>
        /// Run the method for particular type of command
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // A fresh Database object is created on each execution. Branches that call
            // db.ExecuteNonQuery let that object open and close a connection per call. Only
            // AddCreditNoteHistory and CommitInvoice attach their commands to a connection they
            // control.
            var db = CPUtilities.CreateDatabase();
            var operationResult = new StringBuilder();

            // Both flags stay false unless a branch looks them up, so only the approve, submit and
            // commit-credit-note paths send real feature values.
            bool bPostingDate = false;
            bool bPPP = false;

            switch (CommandType)
            {
                case CreditNoteStatusCommandType.AddCreditNoteHistory:
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daUpdateCreditNoteStatus"))
                    {
                        // The command must run on the transaction's own connection. It is executed
                        // with cmd.ExecuteNonQuery rather than db.ExecuteNonQuery so that no
                        // separate connection is opened outside the caller's transaction.
                        cmd.Connection = DBTransaction.Connection;
                        cmd.Transaction = DBTransaction;
                        db.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, CreditNoteID);
                        db.AddInParameter(cmd, "@Status", DbType.String, Status);
                        db.AddInParameter(cmd, "@StatusChangeReason", DbType.String, StatusChangeReason);
                        // Every branch builds the user id this way. A missing LoggedInUser entry
                        // throws NullReferenceException at ToString, and a value that is not a
                        // GUID throws FormatException, in both cases before the procedure runs.
                        db.AddInParameter(cmd, "@StatusChangedBy", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        cmd.ExecuteNonQuery();
                    }
                    break;
                case CreditNoteStatusCommandType.SubmitCreditNoteForApproval:
                    // The feature lookup is a separate call made before the procedure, and its
                    // boolean result is sent as @bPPP.
                    bPPP = InvoiceCommand.DoesUserHasFeature("PPP").BResult;
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_SubmitForApproval"))
                    {
                        db.AddInParameter(cmd, "@ItemId", DbType.Guid, CreditNoteID);
                        db.AddInParameter(cmd, "@ItemType", DbType.String, "CN");
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@bPPP", DbType.Byte, bPPP);
                        //OutParam
                        db.AddOutParameter(cmd, "@NewStatus", DbType.String, 5);
                        db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 0);
                        db.ExecuteNonQuery(cmd);
                        // If the procedure leaves @NewStatus NULL, DBNull's ToString gives an
                        // empty string. If @InClosedPeriod comes back NULL, Convert.ToBoolean
                        // throws InvalidCastException instead.
                        sReturn = db.GetParameterValue(cmd, "NewStatus").ToString();
                        bReturn = Convert.ToBoolean(db.GetParameterValue(cmd, "InClosedPeriod"));
                    }

                    break;
                case CreditNoteStatusCommandType.ApproveCreditNote:
                    // Both settings are looked up before the approval call and are sent as
                    // @UsePostingDate and @bPPP.
                    bPostingDate = InvoiceCommand.IsHiddenInvoicePostingDate().BResult;
                    bPPP = InvoiceCommand.DoesUserHasFeature("PPP").BResult;

                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "BI_ApproveInvoices"))
                    {
                        // Credit notes are approved through the invoice approval procedure. The
                        // "CN" type code and the credit note id, passed as @InvoiceID, identify
                        // the item.
                        db.AddInParameter(cmd, "@Action", DbType.String, "Approve");
                        db.AddInParameter(cmd, "@Type", DbType.String, "CN");
                        db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, CreditNoteID);
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@Reason", DbType.String, StatusChangeReason);
                        db.AddInParameter(cmd, "@UsePostingDate", DbType.Byte, bPostingDate);
                        db.AddInParameter(cmd, "@bPPP", DbType.Byte, bPPP);
                        //OutParams
                        db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 0);
                        db.ExecuteNonQuery(cmd);
                        // Here bReturn is false only when InClosedPeriod comes back true. A
                        // database NULL read through ADO.NET is DBNull.Value rather than null, and
                        // either counts as not in a closed period.
                        var inClosedPeriod = db.GetParameterValue(cmd, "InClosedPeriod");
                        if (inClosedPeriod != null && inClosedPeriod != DBNull.Value && Convert.ToBoolean(inClosedPeriod))
                            bReturn = false;
                        else
                            bReturn = true;
                    }
                    break;
                case CreditNoteStatusCommandType.RejectCreditNote:
                case CreditNoteStatusCommandType.RejectInvoice:
                    // The default code "IN" serves RejectInvoice. For example, RejectCreditNote
                    // switches it to "CN", and the procedure receives the id from InvoiceID with
                    // @Type "CN".
                    string typecode = "IN";

                    if (CommandType == CreditNoteStatusCommandType.RejectCreditNote)
                        typecode = "CN";
                    

                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "RejectInvoiceCreditNote"))
                    {

                        db.AddInParameter(cmd, "@UserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@Status", DbType.String, Status);
                        db.AddInParameter(cmd, "@Type", DbType.String, typecode);
                        db.AddInParameter(cmd, "@StatusChangeReason", DbType.String, StatusChangeReason);  // Record Reject Reason
                        db.AddOutParameter(cmd, "@Return", DbType.Boolean, 0);
                        db.AddOutParameter(cmd, "@HasItemToApprove", DbType.Boolean, 0);
                        db.ExecuteNonQuery(cmd);
                        // The direct cast requires a real boolean. If the procedure leaves @Return
                        // NULL, this throws InvalidCastException instead of yielding false.
                        if ((bool)db.GetParameterValue(cmd, "Return") == true)
                        {
                            bReturn = true;
                        }
                        else
                        {
                            bReturn = false;
                        }
                        
                        // The boolean output becomes a number: true gives 1 and false gives 0. A
                        // NULL value throws InvalidCastException.
                        iReturn = Convert.ToInt16(db.GetParameterValue(cmd, "HasItemToApprove"));
                    }
                    break; 
                case CreditNoteStatusCommandType.CommitCreditNote:
                    // The feature flag is sent here as @HasPPP, typed as Boolean, while the other
                    // branches send @bPPP as Byte.
                    bPPP = InvoiceCommand.DoesUserHasFeature("PPP").BResult;
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_CommitCreditNote"))
                    {
                        db.AddInParameter(cmd, "@CreditNoteID", DbType.Guid, CreditNoteID);
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@HasPPP", DbType.Boolean, bPPP);
                        db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 0);
                        db.AddOutParameter(cmd, "@Error", DbType.Boolean, 0);
                        db.ExecuteNonQuery(cmd);
                        // bReturn is true when the credit note is in a closed period. iReturn
                        // becomes 1 when @Error is true and 0 when it is false.
                        bReturn = Convert.ToBoolean(db.GetParameterValue(cmd, "InClosedPeriod"));
                        iReturn = Convert.ToInt16(db.GetParameterValue(cmd, "Error"));
                    }
                    break;
                case CreditNoteStatusCommandType.SubmitInvoiceForApproval:
                    bPPP = InvoiceCommand.DoesUserHasFeature("PPP").BResult;

                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_SubmitForApproval"))
                    {
                        db.AddInParameter(cmd, "@ItemId", DbType.Guid, InvoiceID);
                        // The item type "I" is what separates this call from
                        // SubmitCreditNoteForApproval, which uses the same procedure with "CN".
                        db.AddInParameter(cmd, "@ItemType", DbType.String, "I");
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@bPPP", DbType.Byte, bPPP);
                        db.AddInParameter(cmd, "@SubmitComments", DbType.String, StatusChangeReason);

                        //OutParam
                        db.AddOutParameter(cmd, "@NewStatus", DbType.String, 5);
                        db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 0);
                        db.ExecuteNonQuery(cmd);
                        sReturn = db.GetParameterValue(cmd, "NewStatus").ToString();
                        bReturn = Convert.ToBoolean(db.GetParameterValue(cmd, "InClosedPeriod"));
                    }

                    break;
                case CreditNoteStatusCommandType.SendInvoiceToDraft:
                    // The literal "D" is the same code that rejectStatus holds.
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_UpdateInvoiceStatus"))
                    {
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@Status", DbType.String, "D");
                        db.ExecuteNonQuery(cmd);
                    }

                    break;
                case CreditNoteStatusCommandType.SendInvoice:
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_UpdateInvoiceStatus"))
                    {
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@Status", DbType.String, "S");
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case CreditNoteStatusCommandType.ArchiveInvoice:
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_UpdateInvoiceStatus"))
                    {
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@Status", DbType.String, "X");
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case CreditNoteStatusCommandType.UpdateInvoiceNumber:
                    // The number update goes through its own procedure rather than the shared
                    // status procedure, and it also sends language and profile context.
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_UpdateCommitNumber"))
                    {
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@InvoiceNumber", DbType.String, InvoiceNumber);
                        db.AddInParameter(cmd, "@LangId", DbType.String, Csla.ApplicationContext.GlobalContext["Language"]);
                        // The comparison is case-insensitive through ToUpper. For example, "itd"
                        // gives true and "ITD2" gives false. A missing CompanyProfile entry throws
                        // NullReferenceException.
                        db.AddInParameter(cmd, "@ITD", DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case CreditNoteStatusCommandType.ClearInvoiceHtml:
                    // Call a stored procedure to clear invoice html. Setting status to submitted.
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_UpdateInvoiceStatus"))
                    {
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@Status", DbType.String, "SUB");
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case CreditNoteStatusCommandType.DiscardInvoice:
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daInvoice_Delete"))
                    {
                        db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, InvoiceID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case CreditNoteStatusCommandType.SendCreditNoteToDraft:
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_SendCreditNoteToDraft"))
                    {
                        db.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, CreditNoteID);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case CreditNoteStatusCommandType.DiscardCreditNote:
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daCreditNote_Delete"))
                    {
                        db.AddInParameter(cmd, "@CreditNoteId", DbType.Guid, CreditNoteID);
                        // This procedure takes the acting user as @UpdatedBy, while most other
                        // branches name that parameter @ResourceId.
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                                                    
                case CreditNoteStatusCommandType.CommitInvoice:
                    // The branch needs its own connection so that both procedures share one local
                    // transaction. The cast assumes the Database object creates SqlClient
                    // connections and throws InvalidCastException otherwise.
                    using (SqlConnection conn = (SqlConnection)db.CreateConnection())
                    {
                       conn.Open();

                        // Both the commit and the snapshot run in this transaction, so a failure
                        // in the snapshot also undoes the invoice commit.
                        DbTransaction tx = conn.BeginTransaction();

                        try
                        {
                            using (var cmd = CPUtilities.GetStoredProcCommand(db, "Invoice_CommitInvoice"))
                            {
                                // SqlClient rejects a command on a connection with a pending local
                                // transaction unless the command's Transaction is set. Both
                                // commands therefore set Connection and Transaction before
                                // executing.
                                cmd.Connection = conn;
                                cmd.Transaction = tx;

                                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, InvoiceID);
                                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, Guid.Empty);
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                                db.AddInParameter(cmd, "@LangId", DbType.String, Csla.ApplicationContext.GlobalContext["Language"]);
                                db.AddInParameter(cmd, "@ITD", DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));

                                db.AddOutParameter(cmd, "@bAllowOverRide", DbType.Boolean, 0);
                                db.AddOutParameter(cmd, "@sInvNumber", DbType.String, 255);
                                db.AddOutParameter(cmd, "@bError", DbType.Int32, 10);

                                cmd.ExecuteNonQuery();
                                // The number comes back before the transaction commits. If a later
                                // step fails, sReturn still holds this value even though the
                                // commit is rolled back, so iReturn must be checked first.
                                sReturn = db.GetParameterValue(cmd, "sInvNumber").ToString();
                                bReturn = Convert.ToBoolean(db.GetParameterValue(cmd, "bAllowOverRide"));
                                // Convert.ToInt16 throws OverflowException for a value outside
                                // -32768 to 32767. That exception is caught below, which rolls
                                // back the transaction and replaces iReturn with 2.
                                iReturn = Convert.ToInt16(db.GetParameterValue(cmd, "bError"));
                              }

                            // The snapshot runs on the same connection and transaction after
                            // Invoice_CommitInvoice, so it sees that procedure's uncommitted
                            // changes.
                            using (var cmd = CPUtilities.GetStoredProcCommand(db, "SaveInvoiceSnapShotXml"))
                            {
                                cmd.Connection = conn;
                                cmd.Transaction = tx;

                                db.AddInParameter(cmd, "@InvoiceID", DbType.Guid, InvoiceID);
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                                cmd.ExecuteNonQuery();
                            }


                            // The commit happens only after both procedures succeed. Any exception
                            // before this point skips it and goes to the rollback.
                            tx.Commit();
                        }
                        catch (Exception)
                        {
                            // The exception is not rethrown. The caller learns about the failure
                            // only through bReturn being false and iReturn being 2, the same value
                            // whether the commit, the snapshot or the output conversion failed.
                            tx.Rollback();
                            bReturn = false;
                            iReturn = 2;
                        }


                        conn.Close();
                    }
                     break;
            }

        }
        #endregion
    }
}
