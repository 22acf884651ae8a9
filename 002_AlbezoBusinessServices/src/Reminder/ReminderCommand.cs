/*
 * Fetches reminder data for one user from the database through the CSLA data portal. Callers use
 * one of four static factories; each builds a command with UserId, sets CommandType and any other
 * inputs, and passes it to DataPortal.Execute, which runs DataPortal_Execute and returns the
 * executed command. DataPortal_Execute switches on CommandType and writes the result into one
 * output member: Reminders, GuestNames, OpenRequests or RejectedRequests. Callers read the result
 * from the returned instance.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Security;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Reminder
{
    /// <summary>
    /// Serializable so the command can travel through the data portal; inputs and outputs live on
    /// the same object, so each factory returns the same type it sends.
    /// </summary>
    [Serializable]
    public class ReminderCommand : CPCommandBase<ReminderCommand>
    {
        #region properties
        /// <summary>
        /// Managed properties are registered with CSLA and accessed through ReadProperty and
        /// LoadProperty; LoadProperty stores the value without running authorization or business
        /// rules.
        /// </summary>
        private static readonly PropertyInfo<ReminderCommandType> CommandTypeProperty = RegisterProperty<ReminderCommandType>(c => c.CommandType);
        public ReminderCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Expense, Time, Task, Request, Knowledge, Invoice, WF and Other are plain auto-properties
        /// that only this assembly can set, which GetReminders does from the filter;
        /// DataPortal_Execute sends each one as a boolean stored-procedure parameter.
        /// </summary>
        public bool Expense
        {
            get;
            internal set;
        }

        /// <summary>
        /// Output of GetOpenRequestsReminder; the other command types leave it at its default of 0.
        /// </summary>
        public int OpenRequests
        {
            get;
            internal set;
        }

        /// <summary>
        /// Output of CheckRejectedRequestReminder; it is true when the query returned at least one
        /// row.
        /// </summary>
        public bool RejectedRequests
        {
            get;
            internal set;
        }

        /// <summary>
        /// Output of GetSponsorReminder, mapping each guest contact name to its access expiry date;
        /// the open-request and rejected-request branches set it to an empty dictionary, and
        /// GetReminders does not touch it.
        /// </summary>
        private static readonly PropertyInfo<Dictionary<string, DateTime>> GuestNamesProperty = RegisterProperty<Dictionary<string, DateTime>>(p => p.GuestNames);
        public Dictionary<string, DateTime> GuestNames
        {
            get { return ReadProperty(GuestNamesProperty); }
            set { LoadProperty(GuestNamesProperty, value); }
        }

        public bool Invoice
        {
            get;
            internal set;
        }

        private static readonly PropertyInfo<bool> ITDFlagProperty = RegisterProperty<bool>(c => c.ITDFlag);
        public bool ITDFlag
        {
            get { return ReadProperty(ITDFlagProperty); }
            set { LoadProperty(ITDFlagProperty, value); }
        }

        public bool Knowledge
        {
            get;
            internal set;
        }

        private static readonly PropertyInfo<string> LangProperty = RegisterProperty<string>(c => c.Lang);
        public string Lang
        {
            get { return ReadProperty(LangProperty); }
            set { LoadProperty(LangProperty, value); }
        }

        public bool Other
        {
            get;
            internal set;
        }

        /// <summary>
        /// Output of GetReminders; it holds the values from the last row read and is not assigned
        /// when the procedure returns no rows.
        /// </summary>
        private static readonly PropertyInfo<ResourceReminders> RemindersProperty = RegisterProperty<ResourceReminders>(p => p.Reminders);
        public ResourceReminders Reminders
        {
            get { return ReadProperty(RemindersProperty); }
            set { LoadProperty(RemindersProperty, value); }
        }

        public bool Request
        {
            get;
            internal set;
        }

        public bool Task
        {
            get;
            internal set;
        }

        public bool Time
        {
            get;
            internal set;
        }

        private static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
        public Guid UserId
        {
            get { return ReadProperty(UserIdProperty); }
            set { LoadProperty(UserIdProperty, value); }
        }

        public bool WF
        {
            get;
            internal set;
        }

        #endregion

        #region Enums

        /// <summary>
        /// Selects which branch DataPortal_Execute runs; each value has its own static factory
        /// below.
        /// </summary>
        public enum ReminderCommandType
        {
            GetReminders,
            GetSponsorReminder,
            GetOpenRequestsReminder,
            CheckRejectedRequestReminder
        }

        #endregion

        #region commands

        /// <summary>
        /// Returns true unconditionally, so each factory's SecurityException branch can only be
        /// reached if this check is changed to return false.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// A null filter turns on every category; otherwise each flag is copied from the filter, so
        /// a filter with only Time = true sends Time true and the other seven false. The filter's
        /// Workflow becomes WF, and Lang and ITDFlag come from their own arguments rather than from
        /// the filter.
        /// </summary>
        public static ReminderCommand GetReminders(Guid userId, string Lang, bool ITDFlag, RemindersFilterDTO filter = null)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            // DataPortal.Execute runs DataPortal_Execute and returns the executed command, whose
            // Reminders member carries the result.
            return DataPortal.Execute(new ReminderCommand
            {
                CommandType = ReminderCommandType.GetReminders,
                UserId = userId,
                Lang = Lang,
                ITDFlag = ITDFlag,
                Time = filter == null || filter.Time,
                Expense = filter == null || filter.Expense,
                Task = filter == null || filter.Task,
                Request = filter == null || filter.Request,
                Knowledge = filter == null || filter.Knowledge,
                Invoice = filter == null || filter.Invoice,
                WF = filter == null || filter.Workflow,
                Other = filter == null || filter.Other
            });
        }

        /// <summary>
        /// The result is in GuestNames of the returned command: the guests sponsored by userId,
        /// each with an expiry date.
        /// </summary>
        public static ReminderCommand GetSponsorReminder(Guid userId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            return DataPortal.Execute(new ReminderCommand
            {
                CommandType = ReminderCommandType.GetSponsorReminder,
                UserId = userId
            });
        }

        /// <summary>
        /// The result is in OpenRequests of the returned command.
        /// </summary>
        public static ReminderCommand GetOpenRequestReminder(Guid userId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");
            return DataPortal.Execute(new ReminderCommand
            {
                CommandType = ReminderCommandType.GetOpenRequestsReminder,
                UserId = userId
            });
        }

        /// <summary>
        /// The result is in RejectedRequests of the returned command.
        /// </summary>
        public static ReminderCommand CheckRejectedRequestReminder(Guid userId)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");
            return DataPortal.Execute(new ReminderCommand
            {
                CommandType = ReminderCommandType.CheckRejectedRequestReminder,
                UserId = userId
            });
        }

        #endregion

        #region dataportal commands

        /// <summary>
        /// Runs on the data portal side after a factory sends the command, and only the branch for
        /// the current CommandType touches the database. A value with no case falls through the
        /// switch and leaves every output unchanged.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // Each branch disposes its command and reader through using blocks on this database
            // object.
            var database = CPUtilities.CreateDatabase();
            // Only the three inline-SQL branches use this builder; the GetReminders branch calls a
            // stored procedure instead.
            var s = new StringBuilder();
            switch (CommandType)
            {
                case ReminderCommandType.GetReminders:

                    using (var cmd = CPUtilities.GetStoredProcCommand(database, "GetResourceReminders"))
                    {
                        // UserId is sent as @ResId, and these parameter names must match the ones
                        // declared by GetResourceReminders.
                        database.AddInParameter(cmd, "@ResId", DbType.Guid, UserId);
                        database.AddInParameter(cmd, "@Lang", DbType.String, Lang);
                        database.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, ITDFlag);
                        database.AddInParameter(cmd, "@Time", DbType.Boolean, Time);
                        database.AddInParameter(cmd, "@Expense", DbType.Boolean, Expense);
                        database.AddInParameter(cmd, "@Task", DbType.Boolean, Task);
                        database.AddInParameter(cmd, "@Request", DbType.Boolean, Request);
                        database.AddInParameter(cmd, "@Invoice", DbType.Boolean, Invoice);
                        database.AddInParameter(cmd, "@WF", DbType.Boolean, WF);
                        database.AddInParameter(cmd, "@Other", DbType.Boolean, Other);

                        using (var dc = new CPSafeDataReader(database.ExecuteReader(cmd)))
                        {
                            // Each row replaces Reminders as a whole, so if several rows come back
                            // only the last one is kept.
                            while (dc.Read())
                            {
                                // UnsubmittedTime and RejectedTime are read as SmartDate values
                                // and CheckedOutItem as a Guid; the other fields are flags, counts
                                // or description strings taken from the same row.
                                Reminders = new ResourceReminders()
                                {
                                    _IsTimeApproval = dc.GetBoolean("IsTimeApproval"),
                                    _IsKBApproval = dc.GetBoolean("IsKBApproval"),
                                    _IsKMReqApproval = dc.GetBoolean("IsKMReqApproval"),
                                    _IsViewInvoiceFeature = dc.GetBoolean("IsViewInvoiceFeature"),
                                    _IsInvoiceApproval = dc.GetBoolean("IsInvoiceApproval"),
                                    _IsCreditApproval = dc.GetBoolean("IsCreditApproval"),
                                    _IsExpenseApprovalFeature = dc.GetBoolean("IsExpenseApprovalFeature"),
                                    _IsExpReportApproval = dc.GetBoolean("IsExpReportApproval"),
                                    _IsApprovedKMAttAccessReq = dc.GetBoolean("IsApprovedKMAttAccessReq"),
                                    _IsRejectedKMAttAccessReq = dc.GetBoolean("IsRejectedKMAttAccessReq"),
                                    _IsRejectedRequest = dc.GetBoolean("IsRejectedRequest"),
                                    _IsDemandApprovalFeature = dc.GetBoolean("IsDemandApprovalFeature"),
                                    _IsDemandScenario = dc.GetBoolean("IsDemandScenario"),
                                    _IsRMVFeature = dc.GetBoolean("IsRMVFeature"),
                                    _IsTasksLate = dc.GetBoolean("IsTasksLate"),
                                    _IsTasksUnStatused = dc.GetBoolean("IsTasksUnStatused"),
                                    _UnsubmittedTime = dc.GetSmartDate("UnsubmittedTime"),
                                    _RejectedTime = dc.GetSmartDate("RejectedTime"),
                                    _DelegatedApproval = dc.GetString("DelegatedApproval"),
                                    _IsRemindSponsor = dc.GetBoolean("IsRemindSponsor"),
                                    _RemindSponsorDays = dc.GetInt32("RemindSponsorDays"),
                                    _IsViewExpFeature = dc.GetBoolean("IsViewExpFeature"),
                                    _IsUnSubExpense = dc.GetBoolean("IsUnSubExpense"),
                                    _IsUnSubExpenseReports = dc.GetBoolean("IsUnSubExpenseReports"),
                                    _IsRejectedExpense = dc.GetBoolean("IsRejectedExpense"),
                                    _IsPendingFinanceExpRep = dc.GetBoolean("IsPendingFinanceExpRep"),
                                    _IsRejectedExpRep = dc.GetBoolean("IsRejectedExpRep"),
                                    _IsApprovedExpRep = dc.GetBoolean("IsApprovedExpRep"),
                                    _IsNewWebItem = dc.GetBoolean("IsNewWebItem"),
                                    _OpenCalls = dc.GetInt32("OpenCalls"),
                                    _IsLogReport = dc.GetBoolean("IsLogReport"),
                                    _PendingSurveys = dc.GetInt32("PendingSurveys"),
                                    _ExpiringSurveys = dc.GetInt32("ExpiringSurveys"),
                                    _CheckedOutKMItems = dc.GetInt32("CheckedOutKMItems"),
                                    _CheckedOutItem = dc.GetGuid("CheckedOutItem"),
                                    _IsRequestWorkflow = dc.GetBoolean("IsRequestWorkflow"),
                                    _RequestWFDesc = dc.GetString("RequestWFDesc"),
                                    _IsProjectWorkflow = dc.GetBoolean("IsProjectWorkflow"),
                                    _ProjectWFDesc = dc.GetString("ProjectWFDesc"),
                                    _IsResourceReqWorkflow = dc.GetBoolean("IsResourceReqWorkflow"),
                                    _ResourceReqWFDesc = dc.GetString("ResourceReqWFDesc"),
                                    _IsOppWorkflow = dc.GetBoolean("IsOppWorkflow"),
                                    _OppWFDesc = dc.GetString("OppWFDesc")
                                };
                            }
                        }
                    }
                    break;
                case ReminderCommandType.GetSponsorReminder:
                    // Created before the read so that a user who sponsors no guests gets an empty
                    // dictionary rather than null.
                    GuestNames = new Dictionary<string, DateTime>();
                    // GuestNames is keyed by the contact name, so for two guests with the same name
                    // (or two blank names, since a null name reads as '') the later row's date is
                    // kept.
                    s.Append("SELECT ga.ExpiryDate, isnull(c.Name,'') Name from GuestAccess ga  WITH (NOLOCK), Contact c  WITH (NOLOCK) where ga.ContactId = c.ContactId and ga.SponsorId = @ResId");
                    // Joins GuestAccess to Contact on ContactId and keeps only rows whose
                    // SponsorId is the user. WITH (NOLOCK) reads without shared locks, so
                    // uncommitted rows can be included.
                    using (var cmd = CPUtilities.GetSqlStringCommand(database, s.ToString()))
                    {
                        database.AddInParameter(cmd, "@ResID", DbType.Guid, UserId);
                        using (var dc = new CPSafeDataReader(database.ExecuteReader(cmd)))
                        {
                            while (dc.Read())
                            {
                                // Uses indexer assignment rather than Add, so a repeated name
                                // overwrites the earlier entry instead of throwing.
                                GuestNames[dc.GetString("Name")] = dc.GetDateTime("ExpiryDate");
                            }
                        }
                    }
                    break;
                case ReminderCommandType.GetOpenRequestsReminder:
                    // Set so that GuestNames is not left null for this command type.
                    GuestNames = new Dictionary<string, DateTime>();
                    // Counts the user's requests whose status is not 'clo', 'can' or 'rej', and
                    // only when the user's Resources row has Deleted = 0x0. A user with no such
                    // row, or with a deleted row, gets a count of 0.
                    s.Append(@"
SELECT Count(1) AS OpenRequests
FROM   Request req WITH (NOLOCK)
       INNER JOIN Resources r WITH (NOLOCK)
         ON r.ResourceId = req.ResourceId
            AND r.Deleted = 0x0
WHERE  RequestStatus NOT IN ('clo','can','rej')
       AND req.ResourceId = @ResourceId
");
                    using (var cmd = CPUtilities.GetSqlStringCommand(database, s.ToString()))
                    {
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, UserId);
                        using (var dc = new CPSafeDataReader(database.ExecuteReader(cmd)))
                        {
                            while (dc.Read())
                            {
                                // COUNT yields exactly one row, so this loop runs once; the
                                // IsDBNull guard turns a null into 0.
                                OpenRequests = dc.IsDBNull("OpenRequests") ? 0 : dc.GetInt32("OpenRequests");
                            }
                        }
                    }
                    break;
                case ReminderCommandType.CheckRejectedRequestReminder:
                    GuestNames = new Dictionary<string, DateTime>();
                    // Gathers rejected ('REJ') requests that the user initiated, plus rejected
                    // requests the user created whose initiator has no Resources row; UNION
                    // removes duplicates between the two sets. A request qualifies only where
                    // dbo.F_IsReqAvail returns a positive value for this user, and TOP 1 1 stops
                    // at the first match.
                    s.Append(@"
SELECT TOP 1 1
FROM (SELECT r.RequestId, r.HelpDeskId, r.QueueId 
      FROM Request r WITH (NOLOCK) 
	  WHERE r.RequestStatus = 'REJ' 
		AND r.Initiator = @ResourceId
	  UNION 
	  SELECT r.RequestId, r.HelpDeskId, r.QueueId 
	  FROM Request r WITH (NOLOCK) 
	  LEFT OUTER JOIN Resources re WITH (NOLOCK) ON r.Initiator = re.ResourceID 
	  WHERE r.RequestStatus = 'REJ' 
		AND re.ResourceID IS NULL
		AND r.CreatedBy = @ResourceId) AS a
WHERE dbo.F_IsReqAvail(@ResourceId, a.RequestId, a.HelpDeskId, a.QueueId,0) > 0;
");
                    using (var cmd = CPUtilities.GetSqlStringCommand(database, s.ToString()))
                    {
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, UserId);
                        // ExecuteScalar returns null when the query yields no row, so this is true
                        // exactly when at least one qualifying rejected request exists; the
                        // selected value itself is never examined.
                        RejectedRequests = database.ExecuteScalar(cmd) != null;
                    }
                    break;
            }
        }

        #endregion
    }
}
