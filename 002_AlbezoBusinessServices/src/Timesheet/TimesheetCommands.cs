/*
 * Runs one timesheet operation per execution of a CSLA command object, picking it by the
 * _commandType string in a single large switch. Each case reads its inputs from the numbered
 * parameter fields such as _param1Guid, _param1DateTime and _param1String. It then builds
 * parameterised SQL in a shared StringBuilder or names a stored procedure, and runs it through an
 * Enterprise Library SqlDatabase. It reports back by setting Found and loading output properties
 * such as OutputField, OutputGuid, OutputDate or OutputNumeric. A few cases compute dates in
 * memory only, and one calls other helpers of this class before querying. Callers must fill the
 * fields the chosen case reads before execution and read Found and the outputs afterwards.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;

namespace Albezo.BusinessServices.Timesheet
{
    public partial class TimesheetCommand : CPCommandBase<TimesheetCommand>
    {
        /// <summary>
        /// Only one switch section runs per execution, so the StringBuilder and the shared locals
        /// start fresh for each case. The locals are declared once at the top because all sections
        /// of a C# switch share one scope. Many cases only ever set Found to true on a match, so
        /// when nothing matches, Found keeps whatever value it held before execution.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // One database object serves every case. Each command below is created from it and
            // disposed by its own using block, and readers are wrapped so that columns can be read
            // by name.
            SqlDatabase db = CPUtilities.CreateDatabase();
            // The large initial capacity lets the longest SQL texts, such as the multi-branch
            // unions further down, be appended without the builder having to grow.
            StringBuilder sb = new StringBuilder(32767);
            StringBuilder b;
            // Nullable because the max-time lookups can return null, which the MaxTimePerDay cases
            // treat as nothing found.
            decimal? iMax;
            decimal? iMaxRtn;
            int i;

            DateTime dtStartMonth;
            DateTime dtEndMonth;
            DateTime dtPrevStartMonth;
            DateTime dtPrevEndMonth;

            DateTime dtFutureStart;

            long iResult;
            long iRemainder;
            DateTime leastDate;

            DateTime dtTemp;

            List<Guid> cutoffBillingOffices;

            string output;

            int iErr;
            Guid loggedInUser;
            Dictionary<int, IList<string>> timeOverlaps;
            List<string> errList;

            List<Tuple<DateTime, Guid, string>> nonProjectTaskByNWD;

            // A command type that matches no case runs no query and touches no output.
            switch (_commandType)
            {
                    #region Time Audit

                // Reads every audit entry for the time row in _param1Guid, oldest first by
                // CreatedOn, and flattens them into one text block in OutputField. _param1String
                // is inserted into each entry in front of its details.
                case "GetTimeHistory":

                    b = new StringBuilder(500);
                    sb.Append("SELECT Trace ");
                    sb.Append("\t\t, Details");
                    sb.Append("\t\t, CreatedOn ");
                    sb.Append("FROM\tTimeAudit WITH (NOLOCK) ");
                    sb.Append("WHERE\tTimeId = @TimeID  ");
                    sb.Append("ORDER BY CreatedOn");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeID", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                // Placeholder 4 is the bare carriage return, so each row becomes:
                                // timestamp, CR, trace text, CR, then _param1String, a space and
                                // the details, then two CRs to separate entries. For a caller
                                // string 'User' and details 'Hours changed', the third line of an
                                // entry reads 'User Hours changed'.
                                b.AppendFormat("{0}{4}{1}{4}{2} {3}{4}{4}",
                                    dr.GetDateTime("CreatedOn"), dr.GetString("Trace"),
                                        _param1String, dr.GetString("Details"),
                                    "\r");
                                Found = true;
                            }
                        }
                    }
                    // The block is loaded even when no rows matched, so OutputField then becomes
                    // an empty string while Found is left as it was.
                    LoadProperty(OutputFieldProperty, b.ToString());

                    break;

                #endregion

                #region standard task

                // Removes the preferred non-project task link between resource _param1Guid and
                // standard task _param2Guid.
                case "RemoveDefaultNonTask":
                    sb.Append(" DELETE Preferredstandardtask WHERE  Resourceid = @ResourceID AND Standardtaskid = @StandardTaskID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StandardTaskID", DbType.Guid, _param2Guid);
                        // ExecuteNonQuery returns the affected row count, and a non-zero count
                        // converts to true. So Found is true when at least one row was deleted and
                        // false when none matched.
                        Found = Convert.ToBoolean(db.ExecuteNonQuery(cmd));
                    }

                    break;

                case "RemoveDefaultTask":
                    // Clears the default-task flag on the resource's assignment row. Found follows
                    // the affected-row count, so it is false when no assignment matches.
                    sb.Append(" UPDATE TaskAssignment SET DefaultTask = 0x0 WHERE  Resourceid = @ResourceID AND taskid = @taskID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskID", DbType.Guid, _param2Guid);
                        Found = Convert.ToBoolean(db.ExecuteNonQuery(cmd));
                    }

                    break;

                case "AddDefaultTask":
                    // Sets the default flag. Deleted assignments are not excluded here, whereas
                    // the GetDefaultTask lookup below reads only live ones.
                    sb.Append(" UPDATE TaskAssignment SET DefaultTask = 0x1 WHERE  Resourceid = @ResourceID AND taskid = @taskID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskID", DbType.Guid, _param2Guid);
                        Found = Convert.ToBoolean(db.ExecuteNonQuery(cmd));
                    }

                    break;

                case "AddDefaultNonTask":
                    // Inserts a new preference row rather than updating an existing one. Found is
                    // true when the insert affected a row.
                    sb.Append(" INSERT INTO Preferredstandardtask  (StandardTaskId, ResourceId) VALUES ( @StandardTaskID, @ResourceID) ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StandardTaskID", DbType.Guid, _param2Guid);
                        Found = Convert.ToBoolean(db.ExecuteNonQuery(cmd));
                    }

                    break;

                case "GetDefaultNonTask":
                    // Existence check for the resource/standard-task preference pair. On a match,
                    // the standard task id is echoed into OutputGuid.
                    sb.Append("Select StandardTaskId FROM PreferredStandardTask WITH (NOLOCK) Where ResourceId = @ResourceID and StandardTaskId = @StandardTaskID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StandardTaskID", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputGuidProperty, dr.GetGuid("StandardTaskId"));
                            }
                        }
                    }

                    break;

                case "GetDefaultTask":
                    sb.Append("Select\tDefaultTask " +
                                " FROM TaskAssignment WITH (NOLOCK) " +
                                "WHERE ResourceId = @ResourceID and TaskId = @TaskID and deleted = 0x0");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskID", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                // Found carries the flag itself. A live assignment that is not the
                                // default yields false, and a missing or deleted assignment leaves
                                // Found unassigned.
                                Found = dr.GetBoolean("DefaultTask");
                            }
                        }
                    }

                    break;

                #endregion

                #region get ids

                case "AllowToSubmitRequestTime":
                    // Looks for an editable, uncertified request-time entry of the resource
                    // between _param1DateTime and _param2DateTime, inclusive at both ends because
                    // of BETWEEN.
                    sb.Append(" SELECT\trt.RequestId ");
                    sb.Append(" FROM\tRequestTime rt  WITH (NOLOCK) ");
                    sb.Append(" WHERE\trt.ResourceId = @ResourceID ");
                    sb.Append("\t\tand rt.StartTime between @StartDate and @EndDate ");
                    sb.Append("\t\tand rt.Editable = 0x1 ");
                    sb.Append("\t\tAND rt.Certified = 0x0 ");
                    // The SQL function is called with the resource and the 'TTR' feature code, and
                    // rows come back only when it yields 0. For any other result, no RequestId is
                    // loaded and Found stays unassigned.
                    sb.Append("\t\tAND dbo.F_FindResourceFeature( @ResourceID, 'TTR') = 0x0 ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Only the first matching row's RequestId is reported; further rows
                            // are ignored.
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputGuidProperty, dr.GetGuid("RequestId"));
                            }
                        }
                    }

                    break;

                case "CheckLockedTasksBeforeSubmit":
                    // Builds a comma list of the distinct names of live tasks where the resource
                    // has editable, uncertified time in the date range and its live assignment is
                    // locked. The SELECT adds each name plus ', ' to one variable, and the final
                    // SELECT returns that variable as a single column.
                    sb.Append("DECLARE\t@CODESTRING\t\t\tVARCHAR(max) ");
                    sb.Append(" SELECT\tDISTINCT @CODESTRING = COALESCE(@CODESTRING, '') + T.Name + ', ' ");
                    sb.Append(" FROM\t[Time] Ti WITH (NOLOCK) ");
                    sb.Append("\t\tINNER JOIN Tasks T WITH (NOLOCK) ON Ti.Taskid = T.Taskid ");
                    sb.Append("\t\t\tAND T.Deleted = 0x0 ");
                    sb.Append("\t\tINNER JOIN Taskassignment Ta WITH (NOLOCK) ON Ti.Taskid = Ta.Taskid ");
                    sb.Append("\t\t\tAND Ti.Resourceid = Ta.Resourceid ");
                    sb.Append("\t\t\tAND Ta.Deleted = 0x0 ");
                    sb.Append(" WHERE\tTi.Resourceid = @ResourceID ");
                    sb.Append("\t\tAND Ti.Timedate BETWEEN @StartDate AND @EndDate ");
                    sb.Append("\t\tAND Ti.Editable = 0x1 ");
                    sb.Append("\t\tAND Ta.Locked = 0x1 ");
                    sb.Append("\t\tAND Ti.Certified = 0x0 ");
                    sb.Append(" SELECT @CODESTRING 'TaskNames' ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // When no task qualifies, the variable stays NULL. Found is set only
                            // when the string read back has a non-zero length.
                            if (dr.Read() && dr.GetString("TaskNames").Length > 0)
                            {
                                Found = true;
                                LoadProperty(OutputFieldProperty, dr.GetString("TaskNames"));
                                // Strips the trailing ', ' left by the accumulation, so 'Design,
                                // Build, ' becomes 'Design, Build'. A result of two characters or
                                // fewer is left as it is.
                                if (OutputField.Length > 2)
                                {
                                    OutputField = OutputField.Remove(OutputField.Length - 2, 2);
                                }
                            }
                        }
                    }

                    break;

                case "CheckProjectsBeforeSubmit":
                    // Uses the same accumulation pattern as the locked-task check, but over the
                    // projects of the resource's editable, uncertified time in the range.
                    sb.Append("DECLARE\t@CODESTRING\t\t\tVARCHAR(max) ");
                    sb.Append(" SELECT\tDISTINCT @CODESTRING = COALESCE(@CODESTRING, '') + P.Name + ', ' ");
                    sb.Append(" FROM\t[Time] Ti WITH (NOLOCK) ");
                    sb.Append("\t\tINNER JOIN Project P WITH (NOLOCK) ON Ti.Projectid = P.Projectid ");
                    sb.Append(" WHERE\tTi.Resourceid = @ResourceID ");
                    sb.Append("\t\tAND Ti.Timedate BETWEEN @StartDate AND @EndDate ");
                    sb.Append("\t\tAND Ti.Editable = 0x1 ");
                    sb.Append("\t\tAND Ti.Certified = 0x0 ");
                    // Only projects whose status is not 'A' are listed, so Found means at least
                    // one such project exists.
                    sb.Append("\t\tAND p.ProjectStatus <> 'A' ");
                    sb.Append(" SELECT @CODESTRING 'ProjectNames'");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read() && dr.GetString("ProjectNames").Length > 0)
                            {
                                Found = true;
                                LoadProperty(OutputFieldProperty, dr.GetString("ProjectNames"));
                                if (OutputField.Length > 2)
                                {
                                    OutputField = OutputField.Remove(OutputField.Length - 2, 2);
                                }
                            }
                        }
                    }

                    break;

                case "CheckTimeAdjustmentsBeforeSubmit":
                    // The CTE merges task time and request time of the resource in the range whose
                    // InvoiceStatus is 0 or 1. Its AdjustmentTimeParent column falls back to the
                    // row's own id, so an original entry and every adjustment pointing at it share
                    // one grouping key.
                    sb.Append(";WITH CTE (EngagementId, Editable, Certified, AdjustmentTimeParent, InvoiceStatus) ");
                    sb.Append("AS (SELECT\tEngagementId, Editable, Certified, ISNULL(AdjustmentTimeParent, TimeId), InvoiceStatus ");
                    sb.Append("    FROM\t[Time]   WITH (NOLOCK) ");
                    sb.Append("    WHERE\tResourceId = @ResourceID ");
                    sb.Append("        AND StartTime BETWEEN @StartDate AND @EndDate ");
                    sb.Append("        AND InvoiceStatus IN (0, 1) ");
                    sb.Append("    UNION ALL ");
                    sb.Append("    SELECT\tEngagementId, Editable, Certified, ISNULL(AdjustmentTimeParent, RequestTimeId), InvoiceStatus ");
                    sb.Append("    FROM\tRequestTime   WITH (NOLOCK) ");
                    sb.Append("    WHERE\tResourceId = @ResourceID ");
                    sb.Append("        AND StartTime BETWEEN @StartDate AND @EndDate ");
                    sb.Append("        AND InvoiceStatus IN (0, 1) ");
                    sb.Append("   ) ");
                    // A row qualifies when it is editable and uncertified, and some row in its
                    // group has InvoiceStatus 1 and an engagement whose billing office sets
                    // PreventTimeAdjustment. That other row may be the row itself. Any single
                    // match is enough, and Found becomes true on the first row read.
                    sb.Append("SELECT TOP 1 1 ");
                    sb.Append("FROM CTE t ");
                    sb.Append("WHERE t.Editable = 0x1 ");
                    sb.Append("AND t.Certified = 0x0 ");
                    sb.Append("AND t.AdjustmentTimeParent IS NOT NULL ");
                    sb.Append("AND EXISTS(SELECT TOP 1 1 FROM CTE ct ");
                    sb.Append("           INNER JOIN Engagement e WITH (NOLOCK) ON ct.EngagementId = e.EngagementId ");
                    sb.Append("           INNER JOIN BillingOfficeInvoiceDefaults d WITH (NOLOCK) ON e.BillingOfficeId = d.BillingOfficeId AND d.PreventTimeAdjustment = 0x01 ");
                    sb.Append("           WHERE t.AdjustmentTimeParent = ct.AdjustmentTimeParent AND ct.InvoiceStatus = 1 )");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            if (dr.Read())
                                Found = true;
                    }
                    break;

                #endregion

                #region delete

                case "TimeAuditExists":
                    // Returns one bit when any audit row exists for the time id, which sets
                    // OutputBoolean to true. With no rows, Found and OutputBoolean are both left
                    // untouched.
                    sb.Append(" SELECT\tTOP 1 Cast(1 as bit) ");
                    sb.Append(" FROM\tTimeAudit  WITH (NOLOCK) ");
                    sb.Append(" WHERE\tTimeId = @TimeID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeID", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputBooleanProperty, dr.GetBoolean(0));
                            }
                        }
                    }
                    break;
                case "AllowDeleteTime":
                    // Found becomes true if any of three conditions holds for the time id: it has
                    // an InvoicedTime row, its engagement is flagged FedAudit, or its RevRec
                    // column is set. UNION collapses duplicates, and a single read is enough.
                    sb.Append(" SELECT\tit.Timeid ");
                    sb.Append(" FROM\tInvoicedtime it WITH (NOLOCK) ");
                    sb.Append(" WHERE\tit.Timeid = @TimeID ");
                    sb.Append(" UNION ");
                    sb.Append(" SELECT\tt.Timeid ");
                    sb.Append(" FROM\t[Time] T WITH (NOLOCK) ");
                    sb.Append(" \t\tINNER JOIN Engagement E  WITH (NOLOCK) ON T.Engagementid = E.Engagementid ");
                    sb.Append("             AND E.Fedaudit = 0x1 ");
                    sb.Append(" WHERE\tT.Timeid = @TimeID ");
                    sb.Append(" UNION ");
                    sb.Append(" SELECT\tt.Timeid ");
                    sb.Append(" FROM\t[Time] t WITH (NOLOCK) ");
                    sb.Append(" WHERE\tt.Timeid = @TimeID ");
                    sb.Append("        AND t.Revrec IS NOT NULL ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeID", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                            }
                        }
                    }
                    break;
                case "AllowDeleteRequestTime":
                    // Request-time counterpart of the check above. It tests for an invoiced
                    // request-time row, a fed-audit engagement, or RevRec set on the request-time
                    // row.
                    sb.Append(" SELECT\tirt.RequestTimeId ");
                    sb.Append(" FROM\tInvoicedRequestTime irt WITH (NOLOCK) ");
                    sb.Append(" WHERE\tirt.RequestTimeId = @TimeID ");
                    sb.Append(" UNION ");
                    sb.Append(" SELECT\trt.RequestTimeId ");
                    sb.Append(" FROM\tRequestTime rt WITH (NOLOCK) ");
                    sb.Append(" \t\tINNER JOIN Engagement E WITH (NOLOCK) ON Rt.Engagementid = E.Engagementid ");
                    sb.Append("             AND E.Fedaudit = 0x1 ");
                    sb.Append(" WHERE\tRt.RequestTimeId = @TimeID ");
                    sb.Append(" UNION ");
                    sb.Append(" SELECT\trt.RequestTimeId ");
                    sb.Append(" FROM\tRequestTime rt WITH (NOLOCK) ");
                    sb.Append(" WHERE\trt.RequestTimeId = @TimeID ");
                    sb.Append(" \t\tAND rt.RevRec IS NOT NULL ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeID", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                            }
                        }
                    }

                    break;

                case "DeleteTaskAssignmentForOpenTaskTime":
                    // Stored procedure call taking the task in _param1Guid, the resource in
                    // _param2Guid and a third resource id in _param3Guid. Found is set true once
                    // the call returns without an exception, whatever the rows affected.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DelTAForOpenTaskTime"))
                    {
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@TimeResourceId", DbType.Guid, _param3Guid);

                        db.ExecuteNonQuery(cmd);
                        Found = true;
                    }

                    break;

                case "DeleteAdjustedTime":
                    // Passes the user, the date range and the integer in _param1Int32 to the
                    // procedure, which reports back through a one-byte boolean output parameter.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DeleteAdjustTime"))
                    {
                        db.AddInParameter(cmd, "@UserId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        db.AddInParameter(cmd, "@PPP", DbType.Int32, _param1Int32);
                        db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 1);
                        db.ExecuteNonQuery(cmd);
                        // Found mirrors @InClosedPeriod directly, so here true means the procedure
                        // reported a closed period. CopyTimeBookingByTimeID below reads the same
                        // parameter inverted.
                        Found = Convert.ToBoolean(db.GetParameterValue(cmd, "@InClosedPeriod"));
                    }

                    break;

                #endregion

                #region Update Time Statuses

                case "UpdateTime":
                    // Marks one time row as approved and certified in a single statement. It locks
                    // the row for editing and stamps _param2Guid as certifier, approver and
                    // updater with the server clock. It also sets InvoiceStatus 3 and ActualStatus
                    // on, and zeroes both regular and overtime hours.
                    sb.Append(" UPDATE\t[Time] ");
                    sb.Append(" SET\tEditable = 0x0 ");
                    sb.Append("\t\t, ApprovalStatus = 'A' ");
                    sb.Append("\t\t, Certified = 0x1 ");
                    sb.Append("\t\t, CertifiedByResourceId = @ResourceID ");
                    sb.Append("\t\t, CertificationDate = GetDate() ");
                    sb.Append("\t\t, SubmittedForApproval = 0x1 ");
                    sb.Append("\t\t, ApprovalStatusDate = GetDate() ");
                    sb.Append("\t\t, ApproverResourceId = @ResourceID ");
                    sb.Append("\t\t, InvoiceStatus = 3 ");
                    sb.Append("\t\t, ActualStatus = 0x1 ");
                    sb.Append("\t\t, UpdatedBy = @ResourceID ");
                    sb.Append("\t\t, UpdatedOn = GetDate() ");
                    sb.Append("\t\t, RegularHours = 0 ");
                    sb.Append("\t\t, OverTimeHours = 0 ");
                    sb.Append(" WHERE\tTimeId = @TimeID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param2Guid);
                        db.ExecuteNonQuery(cmd);
                        Found = true;
                    }

                    break;

                case "UpdateRequestTime":
                    // Applies the same update to a request-time row. On this table the approver
                    // column is ApprovalResourceId.
                    sb.Append(" UPDATE\tRequestTime ");
                    sb.Append(" SET\tEditable = 0x0 ");
                    sb.Append("\t\t, ApprovalStatus = 'A' ");
                    sb.Append("\t\t, Certified = 0x1 ");
                    sb.Append("\t\t, CertifiedByResourceId = @ResourceID ");
                    sb.Append("\t\t, CertificationDate = GetDate() ");
                    sb.Append("\t\t, SubmittedForApproval = 0x1 ");
                    sb.Append("\t\t, ApprovalStatusDate = GetDate() ");
                    sb.Append("\t\t, ApprovalResourceId = @ResourceID ");
                    sb.Append("\t\t, InvoiceStatus = 3 ");
                    sb.Append("\t\t, ActualStatus = 0x1 ");
                    sb.Append("\t\t, UpdatedBy = @ResourceID ");
                    sb.Append("\t\t, UpdatedOn = GetDate() ");
                    sb.Append("\t\t, RegularHours = 0 ");
                    sb.Append("\t\t, OverTimeHours = 0 ");
                    sb.Append(" WHERE\tRequestTimeId = @TimeID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param2Guid);
                        db.ExecuteNonQuery(cmd);
                        Found = true;
                    }

                    break;

                #endregion

                #region copy

                case "CopyTimeBookingByTimeID":
                    // Copies the time booking in _param1Guid for resource _param2Guid across the
                    // _param1DateTime to _param2DateTime range, recording _param3Guid as the
                    // booker.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "CopyTimeBookingByTimeId"))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResId", DbType.Guid, _param2Guid);

                        db.AddInParameter(cmd, "@FromDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@ToDate", DbType.DateTime, _param2DateTime);
                        db.AddInParameter(cmd, "@BookedByResId", DbType.Guid, _param3Guid);

                        db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 1);

                        db.ExecuteNonQuery(cmd);
                        // Found is the negation of @InClosedPeriod, so it is true when the
                        // procedure did not report a closed period.
                        Found = !(Convert.ToBoolean(db.GetParameterValue(cmd, "@InClosedPeriod")));
                    }

                    break;

                case "CopyTimeBookingWithinPeriod":
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "CopyTimeBookingWithinPeriod"))
                    {
                        // Copies bookings within the period for resource _param1Guid, recording
                        // _param2Guid as the booker.
                        db.AddInParameter(cmd, "@ResId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@FromDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@ToDate", DbType.DateTime, _param2DateTime);
                        db.AddInParameter(cmd, "@BookedByResId", DbType.Guid, _param2Guid);
                        // The resource's time unit type and its conversion-to-day factor are
                        // looked up before the call and passed as inputs.
                        db.AddInParameter(cmd, "@PlanInDayMetric", DbType.String, PlanningInDays.UserUnitType(_param1Guid, "TIM"));
                        db.AddInParameter(cmd, "@ConvToDay", DbType.Decimal, PlanningInDays.GetConversionToDay(_param1Guid));

                        // There are two outputs: an integer result code, read into OutputNumeric,
                        // and a tooltip string of unbounded size, read into OutputField.
                        db.AddOutParameter(cmd, "@Results", DbType.Int32, OutputNumeric);
                        db.AddOutParameter(cmd, "@UpdateTaskToolTip", DbType.String, Int32.MaxValue);

                        db.ExecuteNonQuery(cmd);
                        LoadProperty(OutputNumericProperty, Convert.ToInt32(db.GetParameterValue(cmd, "@Results")));
                        LoadProperty(OutputFieldProperty, Convert.ToString(db.GetParameterValue(cmd, "@UpdateTaskToolTip")));
                        // Success is defined as a zero result code; any other code leaves Found
                        // false.
                        Found = OutputNumeric == 0;
                    }

                    break;

                #endregion

                #region Save Timesheet Status

                case "SaveTimesheetStatus":

                    // The batch updates one task assignment with the status entered on the
                    // timesheet and derives the actual dates in SQL. @actualStart is a batch
                    // variable, while @actualFinish is the bound parameter, which the batch may
                    // overwrite before the UPDATE uses it.
                    sb.Append(" DECLARE @actualStart DATETIME ");
                    // When remaining hours are 0 and percent complete is 100, actual start and
                    // finish become the earliest and latest TimeDate the resource booked on the
                    // task. With no bookings, both fall back to today with the time dropped by
                    // F_DROPTIME.
                    sb.Append(" IF @remaininghours = 0  AND @percentcomplete = 100 "); 
                    sb.Append(" BEGIN ");
                    sb.Append(" SELECT @actualStart = MIN(TimeDate), @actualFinish = MAX(TimeDate) FROM Time t WITH(NOLOCK) WHERE t.TaskId = @taskid AND t.ResourceId = @resourceid ");
                    sb.Append(" IF @actualStart IS NULL ");
                    sb.Append(" BEGIN ");
                    sb.Append(" SET @actualStart = dbo.F_DROPTIME(GETDATE()) ");
                    sb.Append(" SET @actualFinish = @actualStart ");
                    sb.Append(" END ");
                    sb.Append(" END ");
                    // Any other combination clears the actual finish, whatever the caller passed
                    // in _param2DateTime.
                    sb.Append(" ELSE IF(@remaininghours<> 0  OR @percentcomplete<> 100) ");
                    sb.Append(" SET @actualFinish = NULL ");
                    sb.Append(" UPDATE TaskAssignment ");
                    sb.Append(" SET RemainingHours = @remaininghours ");
                    sb.Append(" , PercentComplete = @percentcomplete ");
                    sb.Append(" , ForecastFinish = @forecastfinish ");
                    // ActualStart is overwritten only when the batch computed a value; otherwise
                    // the CASE keeps the stored one.
                    sb.Append(" , ActualStart = CASE WHEN @actualStart  IS NOT NULL THEN @actualStart ELSE ActualStart END ");
                    sb.Append(" , ActualFinish = @actualfinish ");
                    sb.Append(" \t\t, Statused = 0x1 ");
                    sb.Append(" \t\t, StatusDate = GetDate() ");
                    sb.Append(" \t\t, TaskStatus = @taskstatus ");
                    sb.Append(" \t\t, UpdatedBy = @updatedby ");
                    sb.Append(" \t\t, UpdatedOn = GetDate() ");
                    // The ForecastStart assignment is appended only when _param3DateTime is set.
                    // The @forecaststart parameter below is added under the same test, and both
                    // tests must stay in step or the batch refers to a parameter that was never
                    // supplied.
                    if (_param3DateTime != DateTime.MinValue)
                        sb.Append("      , ForecastStart = @forecaststart ");
                    sb.Append("        , ResourceComment = @resourcecomment ");
                    sb.Append(" WHERE \tTaskId = @taskid ");
                    sb.Append(" \t\tAND ResourceId = @resourceid ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@remaininghours", DbType.Decimal, _param1Decimal);
                        db.AddInParameter(cmd, "@percentcomplete", DbType.Decimal, _param2Decimal);

                        // DateTime.MinValue means no date for these inputs and is stored as NULL.
                        // The forecast start further down follows the same convention.
                        if (_param1DateTime != DateTime.MinValue)
                            db.AddInParameter(cmd, "@forecastfinish", DbType.DateTime, _param1DateTime);
                        else
                            db.AddInParameter(cmd, "@forecastfinish", DbType.DateTime, DBNull.Value);

                        if (_param2DateTime != DateTime.MinValue)
                            db.AddInParameter(cmd, "@actualfinish", DbType.DateTime, _param2DateTime);
                        else
                            db.AddInParameter(cmd, "@actualfinish", DbType.DateTime, DBNull.Value);

                        // An empty status string is stored as NULL rather than as an empty value.
                        if (_param1String == string.Empty)
                            db.AddInParameter(cmd, "@taskstatus", DbType.String, DBNull.Value);
                        else
                            db.AddInParameter(cmd, "@taskstatus", DbType.String, _param1String);

                        db.AddInParameter(cmd, "@updatedby", DbType.Guid, _param1Guid);

                        if (_param3DateTime != DateTime.MinValue)
                            db.AddInParameter(cmd, "@forecaststart", DbType.DateTime, _param3DateTime);

                        db.AddInParameter(cmd, "@resourcecomment", DbType.String, _resourceComment);

                        // _param2Guid is the task and _param3Guid is the resource; _param1Guid is
                        // the updater.
                        db.AddInParameter(cmd, "@taskid", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@resourceid", DbType.Guid, _param3Guid);

                        db.ExecuteNonQuery(cmd);

                        Found = true;
                    }

                    break;

                #endregion

                #region Get Values

                case "GetDefaultTimeWorkGroup":

                    // Returns the work location group, location, code category and code defaults
                    // for a resource on a task, plus whether each may be overridden. This first
                    // branch takes the defaults stored on the resource's live task assignment.
                    sb.Append(" SELECT DISTINCT Wlg.WorkLocationGroupId ");
                    sb.Append("                 , Wlg.Name 'Worklocationgroupname' ");
                    sb.Append("                 , wl.WorkLocationId ");
                    sb.Append("                 , Wl.Name\t'Worklocationname' ");
                    sb.Append("                 , Wcc.WorkCodeCategoryId ");
                    sb.Append("                 , Wcc.Name\t'Workcodecategoryname' ");
                    sb.Append("                 , wc.WorkCodeId ");
                    sb.Append("                 , Wc.Name\t'Workcodename' ");
                    sb.Append("                 , Tawd.AllowTALocOverride ");
                    sb.Append("                 , Tawd.AllowTAWorkCodeOverride ");
                    sb.Append(" FROM   TaskAssignment Ta WITH (NOLOCK) ");
                    sb.Append("        INNER JOIN TaskAssignmentWorkDefaults Tawd WITH (NOLOCK) ON Ta.TaskAssignmentId = Tawd.TaskAssignmentID ");
                    sb.Append("        LEFT JOIN WorkLocationGroups Wlg WITH (NOLOCK) ON Wlg.WorkLocationGroupId = Tawd.WorkLocationGroupID AND wlg.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkLocations Wl WITH (NOLOCK) ON Wl.WorkLocationId = Tawd.WorkLocationID AND wl.Deleted = 0x0  ");
                    sb.Append("        LEFT JOIN WorkCodeCategories Wcc WITH (NOLOCK) ON Wcc.WorkCodeCategoryId = Tawd.WorkCodeCategoryID AND wcc.Deleted = 0x0  ");
                    sb.Append("        LEFT JOIN WorkCodes Wc WITH (NOLOCK) ON Wc.WorkCodeId = Tawd.WorkCodeID AND wc.Deleted = 0x0 ");
                    sb.Append(" WHERE  Ta.ResourceId = @resourceid ");
                    sb.Append("        AND ta.Deleted = 0x0 ");
                    sb.Append("        AND Ta.TaskId = @taskid ");
                    // The second branch returns the task's own defaults, but only when the
                    // resource has no live assignment on the task, as the NOT EXISTS enforces.
                    sb.Append(" UNION ");
                    sb.Append(" SELECT wlg.WorkLocationGroupId ");
                    sb.Append("        , wlg.Name 'Worklocationgroupname' ");
                    sb.Append("        , wl.WorkLocationId ");
                    sb.Append("        , wl.Name 'Worklocationname' ");
                    sb.Append("        , wcc.WorkCodeCategoryId ");
                    sb.Append("        , wcc.Name 'Workcodecategoryname' ");
                    sb.Append("        , wc.WorkCodeId ");
                    sb.Append("        , wc.Name 'Workcodename' ");
                    sb.Append("        , t.AllowTALocOverride ");
                    sb.Append("        , t.AllowTAWorkCodeOverride ");
                    sb.Append(" FROM   Tasks t WITH (NOLOCK) ");
                    sb.Append("        INNER JOIN TaskWorkDefaults tw WITH (NOLOCK) ON tw.TaskID = t.TaskId ");
                    sb.Append("        LEFT JOIN WorkLocationGroups wlg WITH (NOLOCK) ON wlg.WorkLocationGroupId = tw.WorkLocationGroupID AND wlg.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkLocations wl WITH (NOLOCK) ON wl.WorkLocationId = tw.WorkLocationID  AND wl.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkCodeCategories wcc WITH (NOLOCK) ON wcc.WorkCodeCategoryId = tw.WorkCodeCategoryID AND wcc.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkCodes wc WITH (NOLOCK) ON wc.WorkCodeId = tw.WorkCodeID AND wc.Deleted = 0x0 ");
                    sb.Append(" WHERE  t.Deleted = 0x0 ");
                    sb.Append("        AND tw.TaskID = @TaskId ");
                    sb.Append("\t\tAND NOT EXISTS( ");
                    sb.Append("\t\t\t\t\t\tSELECT\t1 ");
                    sb.Append("\t\t\t\t\t\tFROM\tTaskAssignment ta WITH (NOLOCK)");
                    sb.Append("\t\t\t\t\t\tWHERE\tta.Deleted = 0x0 ");
                    sb.Append("\t\t\t\t\t\t\t\tAND ta.ResourceId = @resourceid ");
                    sb.Append("\t\t\t\t\t\t\t\tAND ta.TaskId =  @TaskId ");
                    sb.Append("\t\t\t\t\t)");
                    // The third branch treats @taskid as a request id and returns the engagement
                    // defaults of that request. It renames the override columns so that all three
                    // branches line up.
                    sb.Append(" UNION ");
                    sb.Append(" SELECT Lg.WorkLocationGroupId ");
                    sb.Append("        , Lg.Name\t'Worklocationgroupname' ");
                    sb.Append("        , L.WorkLocationId ");
                    sb.Append("        , L.Name\t'Worklocationname' ");
                    sb.Append("        , Wc.WorkCodeCategoryId ");
                    sb.Append("        , Wc.Name\t'Workcodecategoryname' ");
                    sb.Append("        , W.WorkCodeId ");
                    sb.Append("        , W.Name\t'Workcodename' ");
                    sb.Append("        , Ew.AllowRequestTimeLocOverride\t'AllowTALocOverride' ");
                    sb.Append("        , Ew.AllowRequestTimeWorkOverride\t'AllowTAWorkCodeOverride' ");
                    sb.Append(" FROM   Request R WITH (NOLOCK) ");
                    sb.Append("        INNER JOIN EngagementWorkDefaults Ew WITH (NOLOCK) ON R.EngagementId = Ew.EngagementID ");
                    sb.Append("        LEFT JOIN WorkCodeCategories Wc WITH (NOLOCK) ON Ew.WorkCodeCategoryID = Wc.WorkCodeCategoryId AND wc.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkCodes W WITH (NOLOCK) ON Ew.WorkCodeID = W.WorkCodeId AND Ew.WorkCodeID = W.WorkCodeId AND w.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkLocationGroups Lg WITH (NOLOCK) ON Ew.WorkLocationGroupID = Lg.WorkLocationGroupId AND lg.Deleted = 0x0 ");
                    sb.Append("        LEFT JOIN WorkLocations L WITH (NOLOCK) ON Ew.WorkLocationID = L.WorkLocationId AND l.Deleted = 0x0 ");
                    sb.Append(" WHERE  R.RequestId = @taskid  ");
                    // Sorting both override flags in descending order puts the most permissive row
                    // first. Only the first row is read below, so a row allowing overrides wins
                    // over others. The LEFT JOINs with Deleted filters give NULL ids for deleted
                    // lookup records instead of dropping the row.
                    sb.Append(" ORDER BY AllowTALocOverride DESC, AllowTAWorkCodeOverride DESC ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@resourceid", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@taskid", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                // Each identity field pairs an id column with its display-name
                                // column, and a NULL id is accepted.
                                LoadProperty(WorkLocationGroupIDProperty, dr.GetNullableIdentityField("Worklocationgroupid", "Worklocationgroupname"));
                                LoadProperty(WorkLocationIDProperty, dr.GetNullableIdentityField("Worklocationid", "Worklocationname"));
                                LoadProperty(WorkCodeCategoryIDProperty, dr.GetNullableIdentityField("Workcodecategoryid", "Workcodecategoryname"));
                                LoadProperty(WorkCodeIDProperty, dr.GetNullableIdentityField("Workcodeid", "Workcodename"));
                                LoadProperty(AllowLocOverrideProperty, dr.GetBoolean("AllowTALocOverride"));
                                LoadProperty(AllowTaskAssignmentOverrideProperty, dr.GetBoolean("AllowTAWorkCodeOverride"));
                            }
                        }
                    }

                    break;

                case "AddOpenTaskWithoutAssignmentToTimesheet":

                    // Loads everything needed to show task _param2Guid on resource _param1Guid's
                    // timesheet, whether or not an assignment exists. ISNULL uses the assignment's
                    // values when present and the task's planned values otherwise.
                    sb.Append(" SELECT\tT.Projectid ");
                    sb.Append(" \t\t, P.Name\t'ProjectName' ");
                    sb.Append(" \t\t, Isnull( P.AlternateName, '' ) 'ProjectAlternateName' ");
                    sb.Append(" \t\t, T.Taskid ");
                    sb.Append(" \t\t, T.Name\t'TaskName' ");
                    sb.Append(" \t\t, E.FedAudit ");
                    sb.Append(" \t\t, Cu.CustomerId  ");
                    sb.Append(" \t\t, Cu.Name\t\t'CustomerName' ");
                    sb.Append(" \t\t, isNull(Cu.AlternateName, '') 'CustomerAlternateName' ");
                    sb.Append(" \t\t, E.Name\t'EngagementName' ");
                    sb.Append(" \t\t, dbo.F_AccessCheckProject( Ta.Resourceid, P.Projectid, @CheckWorkgroup) 'ViewProject' ");
                    sb.Append(" \t\t, E.BillingOfficeId ");
                    sb.Append("\t\t, ISNULL( ta.RemainingDays, T.AssignmentPlannedDays ) 'Remainingdays' ");
                    sb.Append("\t    , ISNULL( Ta.RemainingHours, T.AssignmentPlannedHours ) 'Remaininghours' ");
                    sb.Append(" \t\t, Ta.PercentComplete ");
                    sb.Append(" \t\t, Isnull( Ta.ForecastStart, T.PlannedStart) 'ForecastStart' ");
                    sb.Append(" \t\t, Isnull( Ta.ForecastFinish, T.PlannedFinish) 'Forecastfinish' ");
                    sb.Append(" \t\t, t.Billable ");
                    sb.Append(" \t\t, P.ProjectType ");
                    sb.Append(" \t\t, P.ProjectStatus ");
                    sb.Append(" \t\t, ISNULL(ta.StatusNotRequired, 0)  'Taskstatusnotrequired' ");
                    sb.Append(" \t\t, P.Deleted 'PDelete' ");
                    sb.Append(" \t\t, T.Deleted 'TDeleted' ");
                    sb.Append(" \t\t, Ta.TaskStatus ");
                    sb.Append(" \t\t, Ta.Statusdate ");
                    sb.Append(" \t\t, isNull(Ta.PlannedStart, t.PlannedStart)\t'PlannedStart' ");
                    sb.Append(" \t\t, isNull(Ta.PlannedFinish, t.PlannedFinish)\t'PlannedFinish' ");
                    sb.Append("\t\t, ISNULL( ta.PlannedDays, 0 ) 'PlannedDays' ");
                    sb.Append("\t\t, ISNULL( Ta.PlannedHours, 0 ) 'PlannedHours' ");
                    sb.Append(" \t\t, Ta.ActualStart ");
                    sb.Append(" \t\t, Ta.ActualFinish ");
                    sb.Append("\t\t, Ta.ActualDays ");
                    sb.Append("\t\t, Ta.ActualHours ");
                    // TimeEntered is a bit that is 1 when the resource holds a live assignment on
                    // the task. It comes from a scalar subquery that yields NULL when no such
                    // assignment exists.
                    sb.Append(" \t\t, CASE WHEN (");
                    sb.Append("\t\t\t\t\t\tSELECT\tTOP 1 1 ");
                    sb.Append("\t\t\t\t\t\tFROM\tTaskAssignment x  WITH (NOLOCK)  ");
                    sb.Append("\t\t\t\t\t\tWHERE\tx.Deleted = 0x0 ");
                    sb.Append("\t\t\t\t\t\t\t\tAND x.ResourceId = @ResourceID ");
                    sb.Append("\t\t\t\t\t\t\t\tAND x.Taskid = @TaskID ");
                    sb.Append("\t\t\t\t\t) IS NULL THEN CAST (0 as bit) ELSE CAST(1 as bit) END ");
                    sb.Append("\t\t\t\t\t'TimeEntered' ");
                    // OpenTaskSelfAssigned is reported true when the assignment's column is NULL,
                    // which includes having no assignment at all. It is false whenever the column
                    // holds any value.
                    sb.Append("        , CASE WHEN ta.OpenTaskSelfAssigned is null THEN cast(1 as bit) ELSE cast(0 as bit) END 'OpenTaskSelfAssigned' ");
                    sb.Append("        , ta.Locked 'TaskAssignmentLock' ");
                    sb.Append("        , P.FirstStatus ");
                    // TaskAssignmentCreated reports whether the LEFT JOIN found an assignment row
                    // for this resource.
                    sb.Append("        , CASE WHEN ta.TaskAssignmentId IS NULL THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END AS TaskAssignmentCreated ");
                    sb.Append(" FROM\tProject P WITH (NOLOCK) ");
                    sb.Append(" \t\tINNER JOIN Tasks T WITH (NOLOCK) ON T.Projectid = P.Projectid ");
                    sb.Append(" \t\tINNER JOIN Managemember M WITH (NOLOCK) ON M.Projectid = T.Projectid ");
                    sb.Append(" \t\tINNER JOIN Resources R WITH (NOLOCK) ON R.Resourceid = M.Resourceid ");
                    sb.Append(" \t\tINNER JOIN Customer Cu WITH (NOLOCK) ON Cu.Customerid = T.Customerid ");
                    sb.Append(" \t\tINNER JOIN Engagement E WITH (NOLOCK) ON E.Engagementid = T.Engagementid ");
                    sb.Append(" \t\tINNER JOIN TaskWorkDefaults Tw WITH (NOLOCK) ON Tw.Taskid = T.Taskid ");
                    sb.Append(" \t\tINNER JOIN WorkCodeCategories Wc WITH (NOLOCK) ON Wc.Workcodecategoryid = Tw.Workcodecategoryid ");
                    sb.Append(" \t\tINNER JOIN WorkCodes W WITH (NOLOCK) ON W.Workcodeid = Tw.Workcodeid ");
                    sb.Append(" \t\tINNER JOIN WorkLocationGroups Lg WITH (NOLOCK) ON Lg.Worklocationgroupid = Tw.Worklocationgroupid ");
                    sb.Append(" \t\tINNER JOIN WorkLocations L WITH (NOLOCK) ON L.Worklocationid = Tw.Worklocationid ");
                    // The assignment join is a LEFT OUTER join filtered to this resource and to
                    // non-deleted rows, so a task without an assignment still returns a row. The
                    // inner joins drop the task if it lacks work defaults, a customer, an
                    // engagement or a manage-member row. They also repeat it once per
                    // manage-member row, and only the first row is read.
                    sb.Append(" \t\tLEFT OUTER JOIN Taskassignment Ta WITH (NOLOCK) ON T.Taskid = Ta.Taskid AND Ta.Deleted = 0x0 AND Ta.Resourceid = @ResourceID ");
                    sb.Append(" \t\tLEFT OUTER JOIN Taskassignmentworkdefaults Tawd WITH (NOLOCK) ON Ta.Taskassignmentid = Tawd.Taskassignmentid ");
                    sb.Append(" WHERE\tT.Taskid = @TaskID ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskID", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@CheckWorkgroup", DbType.Boolean, _param1Boolean);
                        db.AddInParameter(cmd, "@PlanInDayMetric", DbType.String,PlanningInDays.UserUnitType(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()),
                            "TIM"));
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                // The project and customer identity fields also carry the
                                // alternate name. SQL defaults it to an empty string, so it is
                                // never NULL.
                                LoadProperty(ProjectIDProperty, dr.GetNullableIdentityField("Projectid", "ProjectName", "ProjectAlternateName"));
                                LoadProperty(TaskIDProperty, dr.GetNullableIdentityField("Taskid", "TaskName"));
                                LoadProperty(FedAuditProperty, dr.GetBoolean("FedAudit"));
                                LoadProperty(CustomerIdProperty, dr.GetNullableIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                                LoadProperty(EngagementNameProperty, dr.GetString("EngagementName"));
                                LoadProperty(ViewProjectProperty, dr.GetBoolean("ViewProject"));
                                LoadProperty(BillingofficeidProperty, dr.GetGuid("Billingofficeid"));
                                LoadProperty(RemainingHoursProperty, dr.GetDecimal("RemainingHours"));
                                LoadProperty(RemainingDaysProperty, dr.GetDecimal("Remainingdays"));
                                LoadProperty(PercentCompletedProperty, dr.GetDecimal("PercentComplete"));
                                LoadProperty(ForecastStartProperty, (SmartDate)dr.GetDateTime("ForecastStart"));
                                LoadProperty(ForecastFinishProperty, (SmartDate)dr.GetDateTime("Forecastfinish"));
                                LoadProperty(TaskBillableProperty, dr.GetBoolean("Billable"));
                                LoadProperty(ProjectTypeProperty, dr.GetString("ProjectType"));
                                LoadProperty(TaskstatusnotrequiredProperty, dr.GetBoolean("Taskstatusnotrequired"));
                                LoadProperty(ProjectDeletedProperty, dr.GetBoolean("PDelete"));
                                LoadProperty(TaskDeletedProperty, dr.GetBoolean("TDeleted"));
                                LoadProperty(ProjectStatusProperty, dr.GetString("ProjectStatus"));
                                LoadProperty(TaskStatusProperty, dr.GetString("TaskStatus"));
                                LoadProperty(StatusDateProperty, (SmartDate)dr.GetDateTime("Statusdate"));
                                LoadProperty(PlannedStartProperty, (SmartDate)dr.GetDateTime("PlannedStart"));
                                LoadProperty(PlannedFinishProperty, (SmartDate)dr.GetDateTime("PlannedFinish"));
                                LoadProperty(PlannedHoursProperty, dr.GetDecimal("PlannedHours"));
                                LoadProperty(PlannedDaysProperty, dr.GetDecimal("PlannedDays"));
                                LoadProperty(ActualStartProperty, (SmartDate)dr.GetDateTime("ActualStart"));
                                LoadProperty(ActualFinishProperty, (SmartDate)dr.GetDateTime("ActualFinish"));
                                LoadProperty(ActualHoursProperty, dr.GetDecimal("ActualHours"));
                                LoadProperty(ActualDaysProperty, dr.GetDecimal("ActualDays"));
                                LoadProperty(IsTimeEnteredProperty, dr.GetBoolean("TimeEntered"));
                                LoadProperty(OpenTaskSelfAssignedProperty, dr.GetBoolean("OpenTaskSelfAssigned"));
                                LoadProperty(TaskAssignmentLockProperty, dr.GetBoolean("TaskAssignmentLock"));
                                LoadProperty(FirstStatusProperty, (SmartDate)dr.GetDateTime("FirstStatus"));
                                LoadProperty(TaskAssignmentCreatedProperty, dr.GetBoolean("TaskAssignmentCreated"));
                            }
                        }
                    }

                    break;

                case "AddStandardTaskToTimesheet":

                    // Looks up a live standard task and flags it as the default when the resource
                    // has a preference row for it. The LEFT JOIN keeps tasks that have no
                    // preference.
                    sb.Append(" SELECT\tSt.Taskid ");
                    sb.Append(" \t\t, St.Name 'TaskName' ");
                    sb.Append(" \t\t, St.TaskDate ");
                    sb.Append("        , CASE WHEN Pst.StandardTaskId IS NULL THEN cast(0 as bit) ELSE cast(1 as bit) END 'DefaultTask' ");
                    sb.Append(" FROM\tStandardTask St WITH (NOLOCK) ");
                    sb.Append(" \t\tLEFT OUTER JOIN PreferredStandardTask Pst WITH (NOLOCK) ON Pst.StandardTaskId = St.Taskid ");
                    sb.Append(" \t\t\tAND Pst.ResourceId = @ResourceID ");
                    sb.Append(" WHERE\tSt.Taskid = @TaskID ");
                    sb.Append(" \t\tAND St.Deleted = 0x0 ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskID", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(TaskIDProperty, dr.GetNullableIdentityField("Taskid", "TaskName"));
                                LoadProperty(TaskStartDateProperty, (SmartDate)dr.GetDateTime("TaskDate"));
                                LoadProperty(TaskDefaultProperty, dr.GetBoolean("DefaultTask"));
                            }
                        }
                    }

                    break;

                case "AddRequestToTimesheet":
                    // Loads request details for placing a request on the resource's timesheet. A
                    // request qualifies when it belongs to the resource directly, or has a demand
                    // row for the resource that is flagged ShowOnTimesheet.
                    sb.Append(" SELECT DISTINCT R.RequestId ");
                    sb.Append(" \t\t\t\t, R.RequestNum ");
                    sb.Append(" \t\t\t\t, R.[Description]\t'RequestDescription' ");
                    sb.Append(" \t\t        , C.CustomerId ");
                    sb.Append(" \t\t        , C.Name 'CustomerName' ");
                    sb.Append(" \t\t        , isNull(C.AlternateName, '') 'CustomerAlternateName' ");
                    sb.Append(" \t\t\t\t, E.FedAudit ");
                    sb.Append(" \t\t\t\t, E.Name 'EngagementName' ");
                    sb.Append(" \t\t\t\t, Prod.ProductName ");
                    sb.Append(" \t\t\t\t, Rt.[Description] 'RequestType' ");
                    sb.Append(" \t\t\t\t, E.Billingofficeid ");
                    sb.Append(" \t\t\t\t, dbo.F_IsReqAvail( @ResourceID, R.Requestid, R.Helpdeskid, R.Queueid, 0 ) 'ViewRequest' ");
                    sb.Append(" \t\t\t\t, p.ProjectId ");
                    sb.Append(" \t\t\t\t, p.Name 'ProjectName' ");
                    sb.Append(" FROM   Request R WITH (NOLOCK) ");
                    sb.Append(" \t    LEFT OUTER JOIN RequestDemand Rd WITH (NOLOCK) ON R.Requestid = Rd.Requestid ");
                    sb.Append(" \t\t \tAND Rd.ShowOnTimesheet = 0x1 ");
                    // The linked project comes through RequestEntity rows of type 'P'; without
                    // one, ProjectId and ProjectName are NULL. DISTINCT collapses duplicates from
                    // the outer joins, but a request linked to several projects still yields
                    // several rows, and only the first is read.
                    sb.Append(" \t    LEFT OUTER JOIN RequestEntity Re ON R.Requestid = Re.Requestid ");
                    sb.Append(" \t\t \tAND Re.RequestEntityType = 'P' ");
                    sb.Append(" \t    LEFT OUTER JOIN Project P ON Re.Entityid = P.Projectid ");
                    sb.Append(" \t\t \tAND Re.RequestEntityType = 'P' ");
                    sb.Append(" \t    INNER JOIN Customer C WITH (NOLOCK) ON R.CustomerId = C.CustomerId ");
                    // The inner joins require engagement work defaults whose category, code,
                    // location group and location records exist. A request missing any of these
                    // returns no row.
                    sb.Append(" \t    INNER JOIN EngagementWorkDefaults Ew WITH (NOLOCK) ON R.EngagementId = Ew.EngagementID ");
                    sb.Append(" \t    INNER JOIN WorkCodeCategories Wc WITH (NOLOCK) ON Ew.WorkCodeCategoryID = Wc.WorkCodeCategoryId ");
                    sb.Append(" \t    INNER JOIN WorkCodes W WITH (NOLOCK) ON Ew.WorkCodeID = W.WorkCodeId ");
                    sb.Append(" \t\t \tAND Ew.WorkCodeID = W.WorkCodeId ");
                    sb.Append(" \t    INNER JOIN WorkLocationGroups Lg WITH (NOLOCK) ON Ew.WorkLocationGroupID = Lg.WorkLocationGroupId ");
                    sb.Append(" \t    INNER JOIN WorkLocations L WITH (NOLOCK) ON Ew.WorkLocationID = L.WorkLocationId ");
                    sb.Append(" \t    INNER JOIN Engagement E WITH (NOLOCK) ON R.EngagementId = E.EngagementId ");
                    sb.Append(" \t    INNER JOIN Product Prod WITH (NOLOCK) ON R.Product = Prod.ProductId ");
                    sb.Append(" \t    INNER JOIN Requesttype Rt WITH (NOLOCK) ON R.RequestType = Rt.Code ");
                    sb.Append(" WHERE  (R.Requestid = @RequestID or '00000000-0000-0000-0000-000000000000' = @RequestID) ");
                    sb.Append(" \t    AND ( ");
                    sb.Append(" \t\t\t\tR.Resourceid = @ResourceID ");
                    sb.Append(" \t\t\t\tOR ");
                    sb.Append(" \t\t\t\tRd.Resourceid = @ResourceID ");
                    sb.Append(" \t\t   ) ");
                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                        {
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@RequestID", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(RequestIDProperty, dr.GetNullableIdentityField("RequestId", "RequestNum", "RequestDescription"));
                                LoadProperty(CustomerIdProperty, dr.GetNullableIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                                LoadProperty(FedAuditProperty, dr.GetBoolean("FedAudit"));
                                LoadProperty(EngagementNameProperty, dr.GetString("EngagementName"));
                                LoadProperty(ProductNameProperty, dr.GetString("ProductName"));
                                LoadProperty(RequestTypeProperty, dr.GetString("RequestType"));
                                LoadProperty(BillingofficeidProperty, dr.GetGuid("Billingofficeid"));
                                // ReqAvail receives the F_IsReqAvail result as a nullable integer.
                                LoadProperty(ReqAvailProperty, dr.GetNullableInt32("ViewRequest"));
                                LoadProperty(ProjectIDProperty, dr.GetNullableIdentityField("ProjectId", "ProjectName"));
                            }
                        }
                    }

                    break;

                case "GetHourPercision":
                    // Reads the workgroup's hour precision, which GetResourceDailyCapacity below
                    // uses as the number of decimal places when rounding. An unknown workgroup
                    // leaves Found unassigned.
                    sb.Append("SELECT HourPrecision FROM Workgroup WITH (NOLOCK) WHERE Workgroupid = @Workgroupid ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@Workgroupid", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputNumericProperty, dr.GetInt32("HourPrecision"));
                            }
                        }
                    }

                    break;

                case "MaxTimePerDay":
                    // Gets the maximum time per day for _param1Guid in time units, as seen by the
                    // logged-in user taken from the CSLA global context. That context entry must
                    // hold a GUID string, or the Guid constructor throws.
                    iMax = PlanningInDays.GetMaxTimePerDayByUnit(_param1Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()),
                        "TIM", false);

                    // A null result returns at once, leaving Found and OutputDecimal untouched.
                    if (iMax == null)
                        return;

                    Found = true;
                    LoadProperty(OutputDecimalProperty, (decimal)iMax);
                    break;
                case "MaxTimePerDayForTimeSheetResource":
                    // This variant takes the resource explicitly in _param2Guid and passes
                    // _param2Boolean through, instead of reading the logged-in user.
                    iMaxRtn = PlanningInDays.GetMaxTimePerDayByUnit(_param1Guid, _param2Guid, "TIM", _param2Boolean);

                    if (iMaxRtn == null)
                        return;

                    Found = true;
                    LoadProperty(OutputDecimalProperty, (decimal)iMaxRtn);
                    break;

                #endregion

                case "ResetCurrentWeek":
                    // Runs the week reset for resource _param1Guid over the range, with
                    // _param2Guid as the acting resource. Found is true once the procedure
                    // returns.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "ResetCurrentWeek"))
                    {
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@BookedByResourceId", DbType.Guid, _param2Guid);
                        db.ExecuteNonQuery(cmd);

                        Found = true;
                    }

                    break;

                case "GetTaskStatus":

                    // The unit type decides which columns come back as hours: 'D' gives the day
                    // columns, 'H' the hour columns and 'F' gives 0. Any other code falls through
                    // the CASE to NULL.
                    sb.Append(" SELECT\tCASE ");
                    sb.Append("\t\t\t\tWHEN @PlanInDayMetric = 'D' THEN ta.PlannedDays ");
                    sb.Append("\t\t\t\tWHEN @PlanInDayMetric = 'F' THEN 0 ");
                    sb.Append("\t\t\t\tWHEN @PlanInDayMetric = 'H' THEN ta.PlannedHours ");
                    sb.Append("\t\t\tEND 'PlannedHours' ");
                    sb.Append("\t\t, CASE ");
                    sb.Append("\t\t\t\tWHEN @PlanInDayMetric = 'D' THEN ta.ActualDays ");
                    sb.Append("\t\t\t\tWHEN @PlanInDayMetric = 'F' THEN 0 ");
                    sb.Append("\t\t\t\tWHEN @PlanInDayMetric = 'H' THEN ta.ActualHours ");
                    sb.Append("\t\t\tEND 'ActualHours'");
                    sb.Append("        , ta.ForecastStart ");
                    sb.Append("\t\t, ta.ForecastFinish ");
                    sb.Append("\t\t, ta.ActualFinish ");
                    sb.Append("\t\t, ta.TaskStatus ");
                    sb.Append("        , ISNULL(ta.StatusNotRequired, 0) 'Taskstatusnotrequired' ");
                    sb.Append("\t\t, ta.PercentComplete ");
                    sb.Append("\t\t, ta.ProjectId ");
                    // ProjectName is a constant empty string, so the project identity field
                    // carries the id with a blank name.
                    sb.Append("\t\t, '' ProjectName ");
                    sb.Append("\t\t, ta.RemainingDays ");
                    sb.Append("\t\t, ta.RemainingHours ");
                    sb.Append(" FROM\tTaskAssignment ta WITH (NOLOCK) ");
                    sb.Append(" WHERE \tta.TaskId = @taskid ");
                    sb.Append(" \t\tAND ta.ResourceId = @resourceid ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@resourceid", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@taskid", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@PlanInDayMetric", DbType.String, PlanningInDays.UserUnitType(_param1Guid, "TIM"));
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(PlannedHoursProperty, dr.GetDecimal("PlannedHours"));
                                LoadProperty(ActualHoursProperty, dr.GetDecimal("ActualHours"));
                                LoadProperty(ForecastStartProperty, (SmartDate)dr.GetDateTime("ForecastStart"));
                                LoadProperty(ForecastFinishProperty, (SmartDate)dr.GetDateTime("Forecastfinish"));
                                LoadProperty(ActualFinishProperty, (SmartDate)dr.GetDateTime("ActualFinish"));
                                LoadProperty(TaskStatusProperty, dr.GetString("TaskStatus"));
                                LoadProperty(TaskstatusnotrequiredProperty, dr.GetBoolean("Taskstatusnotrequired"));
                                LoadProperty(PercentCompletedProperty, dr.GetDecimal("PercentComplete"));
                                LoadProperty(ProjectIDProperty, dr.GetNullableIdentityField("ProjectId", "ProjectName"));
                                // Remaining hours and remaining days are both returned
                                // unconverted, whatever the unit type.
                                LoadProperty(RemainingHoursProperty, dr.GetDecimal("RemainingHours"));
                                LoadProperty(RemainingDaysProperty, dr.GetDecimal("Remainingdays"));
                            }
                        }
                    }

                    break;

                case "GetResourceTotalHoursForDay":
                    // Returns the total booked time for the resource over the range, as computed
                    // by the procedure. _param2Guid is passed as @TimeId, and _param1Boolean goes
                    // into the unit-type lookup.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetResourceTotalHoursForDay"))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@PlanInDayMetric", DbType.String, PlanningInDays.UserUnitType(_param1Guid, "TIM", _param1Boolean));
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputDecimalProperty, dr.GetDecimal("totalhrs"));
                            }
                        }
                    }

                    break;

                #region get ids

                case "GetTaskName":

                    // Resolves a display name for an id that may belong to a live standard task, a
                    // request (shown by its number) or a live project task. UNION removes
                    // identical names; if the id matches in more than one table, the first row
                    // read wins.
                    sb.Append(" SELECT\tName 'TaskNames' ");
                    sb.Append(" FROM\tStandardTask WITH (NOLOCK) ");
                    sb.Append(" WHERE  Deleted = 0x0 ");
                    sb.Append("\t\tAND TaskId = @taskid ");
                    sb.Append(" UNION ");
                    sb.Append(" SELECT RequestNum 'TaskNames' ");
                    sb.Append(" FROM\tRequest WITH (NOLOCK) ");
                    sb.Append(" WHERE\tRequestId = @taskid ");
                    sb.Append(" UNION ");
                    sb.Append(" SELECT\tName 'TaskNames' ");
                    sb.Append(" FROM\tTasks WITH (NOLOCK) ");
                    sb.Append(" WHERE\tDeleted = 0x0 ");
                    sb.Append("\t\tAND TaskId = @taskid ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@taskid", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputFieldProperty, dr.GetString("TaskNames"));
                            }
                        }
                    }

                    break;

                #endregion

                #region adjust payroll

                case "AdjustPayroll":
                    {
                        // With no start date, a fixed sentinel date is returned at once and Found
                        // is not touched.
                        if (_param1DateTime.Date.Equals(DateTime.MinValue))
                        {
                            LoadProperty(OutputDateProperty, (SmartDate)new DateTime(1999, 1, 1));
                            return;
                        }

                        // Works out a payroll period start. First it places a window around
                        // _param2DateTime according to _param1Int32: 12 steps by whole months, 24
                        // by half months split at the 15th, and 13, 26 or 52 by 52/n weeks. Then
                        // it steps that window back one period at a time.
                        i = 0;

                        dtStartMonth = new DateTime();
                        dtEndMonth = new DateTime();
                        dtPrevStartMonth = new DateTime();
                        dtPrevEndMonth = new DateTime();

                        switch (_param1Int32)
                        {
                            // For 12, the window ends on the last day of _param2DateTime's month
                            // and starts on the last day of the previous month. For example, day
                            // 10 of a 31-day month that follows a 28-day month gives an end on day
                            // 31 and a start on day 28 of the prior month.
                            case 12:
                                i = 1;
                                dtEndMonth = new DateTime(_param2DateTime.Year, _param2DateTime.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(_param2DateTime.Year, _param2DateTime.Month));
                                dtTemp = _param2DateTime.AddMonths(-1);
                                dtStartMonth= new DateTime(dtTemp.Year, dtTemp.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(dtTemp.Year, dtTemp.Month));
                                break;

                            // For 24, the window is split at the 15th. After day 15 it runs from
                            // the 15th to the month's last day. On or before day 15 it starts on
                            // the last day of the previous month and ends on the 15th of the
                            // following month.
                            case 24:
                                i = 2;
                                dtPrevEndMonth = _param2DateTime.AddMonths(1);
                                dtEndMonth = _param2DateTime.Day > 15 ? 
                                    new DateTime(_param2DateTime.Year, _param2DateTime.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(_param2DateTime.Year, _param2DateTime.Month)) : 
                                    new DateTime(dtPrevEndMonth.Year, dtPrevEndMonth.Month, 15);
                                dtTemp = _param2DateTime.AddMonths(-1);
                                dtStartMonth = _param2DateTime.Day > 15 ? 
                                    new DateTime(_param2DateTime.Year, _param2DateTime.Month, 15) : 
                                    new DateTime(dtTemp.Year, dtTemp.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(dtTemp.Year, dtTemp.Month));
                                break;

                            // For 13, 26 and 52, i becomes 4, 2 and 1 weeks. The rounded count of
                            // weeks between _param1DateTime and _param2DateTime is cut down to a
                            // multiple of i by integer division, and GetStatusDate turns it into
                            // an anchored date. For example, with 26 and 45 days apart, 45/7 ≈
                            // 6.43 rounds to 6 and (6/2)*2 = 6; with 49 days, 7 also becomes 6.
                            case 13:
                            case 26:
                            case 52:
                                i = 52 / _param1Int32;
                                dtStartMonth = (DateTime)GetStatusDate(_param1DateTime.Date,
                                    (((long)Math.Round((_param2DateTime.Date.Subtract(_param1DateTime.Date).Days) / 7.0, 0)) / i) * i).OutputDate;
                                dtEndMonth = dtStartMonth;
                                break;
                        }

                        // Steps back one period while the window start plus the _param2Int32 day
                        // allowance still reaches _param2DateTime. For example, for 12 with the
                        // start on day 28 of the prior month, an allowance of 15 and a target of
                        // day 10: day 28 plus 15 passes day 10, so one step moves the start to the
                        // last day of the month before. That date plus 15 falls short of the
                        // target, so the loop stops.
                        while (dtStartMonth.AddDays(_param2Int32) >= _param2DateTime.Date)
                        {
                            switch (_param1Int32)
                            {
                                // Month step: the end moves back to the last day of its previous
                                // month, and the start moves to the last day of the month before
                                // its own. AddMonths clamps to the shorter month, so the last day
                                // is rebuilt through GetDaysInMonth rather than kept from
                                // AddMonths.
                                case 12:
                                    dtPrevStartMonth = dtEndMonth.AddMonths(-1);
                                    dtEndMonth = new DateTime(dtPrevStartMonth.Year, dtPrevStartMonth.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(dtPrevStartMonth.Year, dtPrevStartMonth.Month));
                                    dtTemp = dtStartMonth.AddMonths(-1);
                                    dtStartMonth = new DateTime(dtTemp.Year, dtTemp.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(dtTemp.Year, dtTemp.Month));
                                    break;

                                // Half-month step: an end after the 15th moves to the 15th of its
                                // month, otherwise it moves to the last day of the previous month.
                                // The start is then derived from the new end in the same way, so
                                // it always sits one boundary before the end.
                                case 24:
                                    dtPrevStartMonth = dtEndMonth.AddMonths(-1);
                                    dtEndMonth = dtEndMonth.Day > 15 ? 
                                        new DateTime(dtEndMonth.Year, dtEndMonth.Month, 15) : 
                                        new DateTime(dtPrevStartMonth.Year, dtPrevStartMonth.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(dtPrevStartMonth.Year, dtPrevStartMonth.Month));
                                    dtTemp = dtEndMonth.AddMonths(-1);
                                    dtStartMonth = dtEndMonth.Day > 15 ? 
                                        new DateTime(dtEndMonth.Year, dtEndMonth.Month, 15) : 
                                        new DateTime(dtTemp.Year, dtTemp.Month, CultureInfo.CurrentCulture.Calendar.GetDaysInMonth(dtTemp.Year, dtTemp.Month));
                                    break;

                                // Week step: the end takes the old start, and the start moves back
                                // i weeks.
                                case 13:
                                case 26:
                                case 52:
                                    dtEndMonth = dtStartMonth;
                                    dtStartMonth = dtStartMonth.AddDays(-i * 7);
                                    break;
                            }
                        }

                        // Only the start is returned; the end values serve only as working state
                        // for the stepping.
                        LoadProperty(OutputDateProperty, (SmartDate)dtStartMonth);
                        break;
                    }

                #endregion

                #region Fed Audit

                case "IsFedAudit":
                    // Reads the FedAudit flag of the live engagement behind a live task, and also
                    // requires a live customer and a live project. No row leaves Found and
                    // OutputBoolean untouched.
                    sb.Append("SELECT e.fedaudit ");
                    sb.Append("FROM   customer c WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN engagement e WITH (NOLOCK) ");
                    sb.Append("         ON c.customerid = e.customerid ");
                    sb.Append("            AND e.deleted = Cast(0 AS BIT) ");
                    sb.Append("            AND c.deleted = Cast(0 AS BIT) ");
                    sb.Append("       INNER JOIN project p WITH (NOLOCK) ");
                    sb.Append("         ON e.engagementid = p.engagementid ");
                    sb.Append("            AND p.deleted = Cast(0 AS BIT) ");
                    sb.Append("       INNER JOIN tasks t WITH (NOLOCK) ");
                    sb.Append("         ON t.projectid = p.projectid ");
                    sb.Append("            AND t.deleted = Cast(0 AS BIT) ");
                    sb.Append("WHERE  t.taskid = @TaskId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputBooleanProperty, dr.GetBoolean(0));
                            }
                        }
                    }

                    break;

                case "IsFedAuditRequestTime":
                    // Request version: reads FedAudit of the live engagement and customer behind a
                    // request. The request itself has no Deleted filter here.
                    sb.Append("SELECT e.fedaudit ");
                    sb.Append("FROM   Customer c WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN Engagement e WITH (NOLOCK) ");
                    sb.Append("         ON c.CustomerId = e.CustomerId ");
                    sb.Append("            AND e.Deleted = CAST(0 AS BIT) AND c.Deleted = CAST(0 AS BIT) ");
                    sb.Append("       INNER JOIN Request r WITH (NOLOCK) ");
                    sb.Append("         ON e.EngagementId = r.EngagementId ");
                    sb.Append("WHERE  r.RequestId = @RequestId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@RequestId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                // Found comes from running the same command again with
                                // ExecuteScalar and converting its first column to bool.
                                // OutputBoolean reads that same column from the open reader.
                                Found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                                LoadProperty(OutputBooleanProperty, dr.GetBoolean(0));
                            }
                        }
                    }

                    break;

                #endregion

                #region Get Cut-off Dates

                case "CheckCutoffDates":
                    output = "";
                    // Calls the closed-period procedure for billing office _param1Guid, resource
                    // _param2Guid, record type _param1String and date _param1DateTime, always
                    // passing 2 as @Type.
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Fin_GetClosedPeriodDate"))
                    {
                        db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@RecordType", DbType.String, _param1String);
                        db.AddInParameter(cmd, "@Date", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@Type", DbType.Int32, 2);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                // Each row appends 'create|1||edit|1||approve', built from three
                                // short integers; for example, 1, 0 and 1 give '1|1||0|1||1'. Rows
                                // are concatenated with no separator between them.
                                output += string.Format("{0}|1||{1}|1||{2}", dr.GetInt16("CreateRecord"),
                                    dr.GetInt16("EditRecord"),
                                    dr.GetInt16("ApproveRecord"));
                            }
                        }
                    }
                    // The string is stored through the CutOffDatesArray property rather than
                    // LoadProperty, and this case does not set Found. With no rows the stored
                    // value is an empty string.
                    CutOffDatesArray = output;
                    break;

                case "GetCutoffBillingOffices":
                    cutoffBillingOffices = new List<Guid>();
                    // Lists billing offices that have a live cut-off date between _param1DateTime
                    // and today's date, inclusive. GROUP BY returns each office once.
                    sb.Append(" SELECT\tBillingOfficeId ");
                    sb.Append(" From ClosePeriod With (NOLOCK) ");
                    sb.Append(" WHERE  Deleted = 0x0 ");
                    sb.Append("    AND CutoffDate >= @CuttOffDate ");
                    sb.Append("    AND CutoffDate <= Cast(GetDate() as Date) ");
                    sb.Append(" Group by BillingOfficeId ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@CuttOffDate", DbType.DateTime, _param1DateTime);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                cutoffBillingOffices.Add(dr.GetGuid("BillingOfficeId"));
                            }
                        }
                    }
                    // The list is assigned even when empty, so after this case the property holds
                    // a list rather than null.
                    CutOffBillingOffices = cutoffBillingOffices;
                    break;

                #endregion

                #region Get Billing Office

                case "GetBillingOfficeId":
                    // Billing office of the live engagement that a time entry belongs to.
                    sb.Append("SELECT billingofficeid ");
                    sb.Append("FROM   TIME t WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN engagement e WITH (NOLOCK) ");
                    sb.Append("         ON t.engagementid = e.engagementid ");
                    sb.Append("            AND e.deleted = Cast(0 AS BIT) ");
                    sb.Append("WHERE  t.timeid = @TimeId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputGuidProperty, dr.GetGuid("billingofficeid"));
                            }
                        }
                    }

                    break;

                case "GetBillingOfficeIdByTask":
                    // Billing office of the live engagement behind a task.
                    sb.Append("SELECT e.billingofficeid ");
                    sb.Append("FROM   tasks t WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN engagement e WITH (NOLOCK) ");
                    sb.Append("         ON t.engagementid = e.engagementid ");
                    sb.Append("            AND e.deleted = Cast(0 AS BIT) ");
                    sb.Append("WHERE  t.taskid = @TaskId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputGuidProperty, dr.GetGuid("billingofficeid"));
                            }
                        }
                    }

                    break;

                case "GetBillingOfficeIdByRequest":
                    // Billing office of the live engagement behind a request.
                    sb.Append("SELECT e.billingofficeid ");
                    sb.Append("FROM   request r WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN engagement e WITH (NOLOCK) ");
                    sb.Append("         ON r.engagementid = e.engagementid ");
                    sb.Append("            AND e.deleted = Cast(0 AS BIT) ");
                    sb.Append("WHERE  r.requestid = @RequestId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@RequestId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputGuidProperty, dr.GetGuid("billingofficeid"));
                            }
                        }
                    }

                    break;

                #endregion

                #region Get Status Date

                case "GetStatusDate":

                    // _param1DateTime is the weekly cycle's anchor, _param2DateTime the comparison
                    // date and _param1Int64 the cycle length in weeks. A length of 0 is treated as
                    // 1, so the remainder arithmetic below never divides by zero.
                    if (_param1Int64 == 0)
                    {
                        _param1Int64 = 1;
                    }

                    dtFutureStart = new DateTime();
                    iResult = 0;
                    iRemainder = 0;
                    leastDate = new DateTime();

                    // An anchor later than the comparison date is returned unchanged.
                    if (DateTime.Compare(_param1DateTime, _param2DateTime) > 0)
                    {
                        leastDate = _param1DateTime;
                    }
                    else
                    {
                        // Otherwise, the weeks elapsed from the anchor to the current clock time
                        // are rounded to a whole number. Math.Round without a mode rounds halves
                        // to even, so 2.5 gives 2 and 3.5 gives 4. The result therefore depends on
                        // when the command runs, not only on its inputs.
                        iResult = (long)Math.Round( DateTime.Now.Subtract(_param1DateTime).TotalDays / 7, 0);

                        if (_param1Int64 == 1)
                        {
                            // With a one-week cycle, the anchor moves forward by that many weeks,
                            // plus one more week if it still falls before the comparison date's
                            // day. For example, an anchor 20 days ago gives 2.86, which rounds to
                            // 3 weeks, landing one day ahead of now.
                            dtFutureStart = _param1DateTime.AddDays(iResult * 7);
                            leastDate = dtFutureStart.Date < _param2DateTime.Date ? dtFutureStart.AddDays(7.0) : dtFutureStart;
                        }
                        else
                        {
                            // For longer cycles, the week count is rounded up to the next multiple
                            // of the cycle. For example, a cycle of 2 and 7 elapsed weeks gives
                            // remainder 1, so 7 + 2 − 1 = 8 weeks after the anchor.
                            Math.DivRem(iResult, _param1Int64, out iRemainder);
                            if (iRemainder > 0)
                            {
                                iResult = iResult + _param1Int64 - iRemainder;
                            }
                            else if (DateTime.Compare(_param1DateTime, _param2DateTime) < 0)
                            {
                                // When the count is already a multiple, including 0, it is
                                // replaced by exactly one cycle if the anchor precedes the
                                // comparison date. For example, a cycle of 2 with 6 elapsed weeks
                                // gives 2 weeks after the anchor.
                                iResult = _param1Int64;
                            }
                            leastDate = _param1DateTime.AddDays(iResult * 7);
                        }
                    }

                    // The computed date goes into OutputDate; this case does not touch Found.
                    LoadProperty(OutputDateProperty, (SmartDate)leastDate);
                    break;

                #endregion

                #region Get Code Detail

                case "GetCodeDetails":
                    output = "";

                    // Reads the mandatory and unused flags of a time code item by joining title
                    // definitions to their descriptions, restricted to the 'TimeCode' type.
                    sb.Append("SELECT DISTINCT t.mandatory, ");
                    sb.Append("                t.unused ");
                    sb.Append("FROM   titledefinitiondescription td WITH (NOLOCK), ");
                    sb.Append("       titledefinition t WITH (NOLOCK) ");
                    sb.Append("WHERE  td.item = t.item ");
                    sb.Append("       AND td.titledefinitiontype = t.titledefinitiontype ");
                    sb.Append("       AND td.titledefinitiontype = 'TimeCode' ");
                    sb.Append("       AND t.item = @Item");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@Item", DbType.String, _param1String);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                Found = true;
                                     // Each row adds 'm|1||u' using the characters '1' or '0'; for
                                     // example, mandatory and not unused gives '1|1||0'. Several
                                     // distinct flag pairs are concatenated with no separator
                                     // between them.
                                     output += string.Format("{0}|1||{1}",
                                         dr.GetBoolean("mandatory") ? '1' : '0',
                                         dr.GetBoolean("unused") ? '1' : '0');
                            }
                        }
                    }
                    CodeDetailsArray = output;
                    break;

                #endregion

                #region Check Locked Time

                case "IsUnsubmittedTime":
                    // Found is true only for a time row still open for entry: editable,
                    // uncertified, approval status NULL or 'R', and no adjustment state or parent.
                    // Its InvoiceStatus must also be something other than 3.
                    sb.Append("SELECT TOP 1 1 ");
                    sb.Append("FROM   TIME WITH (NOLOCK) ");
                    sb.Append("WHERE  editable = 0x1 ");
                    sb.Append("       AND certified = 0x0 ");
                    sb.Append("       AND (approvalstatus IS NULL  ");
                    sb.Append("             OR approvalstatus = 'R') ");
                    sb.Append("       AND adjustmentstatus = 0 ");
                    sb.Append("       AND (ISNULL(adjustmenttimestatus, '')='') ");
                    sb.Append("       AND (adjustmenttimeparent IS NULL) ");
                    sb.Append("       AND invoicestatus <> 3 ");
                    sb.Append("       AND timeid = @TimeId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputBooleanProperty, true);
                            }
                            else
                            {
                                // With no match, the fixed code -513 goes into OutputNumeric, and
                                // Found is left as it was.
                                LoadProperty(OutputNumericProperty, -513);
                            }
                        }
                    }

                    break;

                case "IsUnsubmittedRequestTime":
                    // Same open-entry test applied to request time, keyed by RequestTimeId.
                    sb.Append("SELECT TOP 1 1 ");
                    sb.Append("FROM   REQUESTTIME WITH (NOLOCK) ");
                    sb.Append("WHERE  editable = 0x1 ");
                    sb.Append("       AND certified = 0x0 ");
                    sb.Append("       AND (approvalstatus IS NULL  ");
                    sb.Append("             OR approvalstatus = 'R') ");
                    sb.Append("       AND adjustmentstatus = 0 ");
                    sb.Append("       AND (ISNULL(adjustmenttimestatus, '')='') ");
                    sb.Append("       AND (adjustmenttimeparent IS NULL) ");
                    sb.Append("       AND invoicestatus <> 3 ");
                    sb.Append("       AND requesttimeid = @RequestTimeId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@RequestTimeId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputBooleanProperty, true);
                            }
                            else
                            {
                                LoadProperty(OutputNumericProperty, -513);
                            }
                        }
                    }

                    break;

                case "IsUnsubmittedStandardTime":
                    // Standard task time version of the test, without an InvoiceStatus condition.
                    sb.Append("SELECT TOP 1 1 ");
                    sb.Append("FROM   STANDARDTASKTIME WITH (NOLOCK) ");
                    sb.Append("WHERE  editable = 0x1 ");
                    sb.Append("       AND certified = 0x0 ");
                    sb.Append("       AND (approvalstatus IS NULL  ");
                    sb.Append("             OR approvalstatus = 'R') ");
                    sb.Append("       AND adjustmentstatus = 0 ");
                    sb.Append("       AND (ISNULL(adjustmenttimestatus, '')='') ");
                    sb.Append("       AND (adjustmenttimeparent IS NULL) ");
                    sb.Append("       AND timeid = @TimeId");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputBooleanProperty, true);
                            }
                            else
                            LoadProperty(OutputNumericProperty, -513);
                        }
                    }

                    break;

                #endregion

                #region Validate Work Location and Code

                case "ValidateWorkLocAndCodeForTime":
                    // Hands the check to a SQL scalar function and returns its integer code in
                    // OutputNumeric. _param1String is passed as @Type, _param3Guid as the category
                    // id and _param4Guid as the item id.
                    sb.Append("SELECT dbo.F_ValidateWorkLocAndCodeForTime(@ResourceId, @TaskId, @Type, @CategoryId, @Id, @bRequestTime) AS iRet");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@Type", DbType.String, _param1String);
                        db.AddInParameter(cmd, "@CategoryId", DbType.Guid, _param3Guid);
                        db.AddInParameter(cmd, "@Id", DbType.Guid, _param4Guid);
                        db.AddInParameter(cmd, "@bRequestTime", DbType.Boolean, _param1Boolean);

                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                Found = true;
                                LoadProperty(OutputNumericProperty, dr.GetInt32("iRet"));
                            }
                        }
                    }
                    break;

                #endregion

                #region AccessCheckTime

                case "AccessCheckTime":

                    iErr = 0;

                    // Access check for editing a time entry; _param1Boolean grants access
                    // outright.
                    if (_param1Boolean)
                    {
                        Found = true;
                    }
                    else
                    {
                        loggedInUser = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());

                        // The 'CTA' feature also grants access for any entry type. Otherwise,
                        // _param1TimeType selects which feature the user needs and which table
                        // records the entry's owner.
                        if (CPFeatures.CheckFeature(loggedInUser, "CTA", false, true))
                        {
                            Found = true;
                        }
                        else
                        {
                            Guid ResourceId;

                            switch (_param1TimeType)
                            {
                                case TimeType.TaskTime:

                                    // Without the task-time feature, code -545 is reported. With
                                    // it and _param2Boolean false, the entry's owner is looked up
                                    // and must be the logged-in user. With _param2Boolean true,
                                    // the lookup is skipped and this branch does not assign Found.
                                    if (!CPFeatures.CheckFeature(loggedInUser, "TTP", false, true))
                                    {
                                        Found = false;
                                        iErr = -545;
                                    }
                                    else if (!_param2Boolean)
                                    {
                                        sb.Append("SELECT ResourceId ");
                                        sb.Append("FROM TIME WITH (NOLOCK) ");
                                        sb.Append("WHERE TimeId = @TimeId ");

                                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                                        {
                                            db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                                            {
                                                if (dr.Read())
                                                {
                                                    ResourceId = dr.GetGuid(0);
                                                    // An owner match grants access. A different owner
                                                    // reports -18 without assigning Found, and a missing
                                                    // row reports -10 with Found false.
                                                    if (ResourceId.Equals(loggedInUser))
                                                    {
                                                        Found = true;
                                                    }
                                                    else
                                                    {
                                                        iErr = -18;
                                                    }
                                                }
                                                else
                                                {
                                                    Found = false;
                                                    iErr = -10;
                                                }
                                            }
                                        }
                                    }
                                    break;

                                case TimeType.RequestTime:

                                    // Request-time branch: needs the 'TTR' feature, reports -578
                                    // without it, and reads the owner from RequestTime by
                                    // RequestTimeId.
                                    if (!CPFeatures.CheckFeature(loggedInUser, "TTR", false, true))
                                    {
                                        Found = false;
                                        iErr = -578;
                                    }
                                    else if (!_param2Boolean)
                                    {
                                        sb.Append("SELECT ResourceId ");
                                        sb.Append("FROM REQUESTTIME WITH (NOLOCK) ");
                                        sb.Append("WHERE RequestTimeId = @TimeId ");

                                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                                        {
                                            db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                                            {
                                                if (dr.Read())
                                                {
                                                    ResourceId = dr.GetGuid(0);
                                                    if (ResourceId.Equals(loggedInUser))
                                                    {
                                                        Found = true;
                                                    }
                                                    else
                                                    {
                                                        iErr = -18;
                                                    }
                                                }
                                                else
                                                {
                                                    Found = false;
                                                    iErr = -10;
                                                }
                                            }
                                        }
                                    }
                                    break;

                                case TimeType.StandardTime:

                                    // Standard-time branch: needs the 'TTN' feature, reports -546
                                    // without it, and reads the owner from StandardTaskTime.
                                    if (!CPFeatures.CheckFeature(loggedInUser, "TTN", false, true))
                                    {
                                        Found = false;
                                        iErr = -546;
                                    }
                                    else if (!_param2Boolean)
                                    {
                                        sb.Append("SELECT ResourceId ");
                                        sb.Append("FROM STANDARDTASKTIME WITH (NOLOCK) ");
                                        sb.Append("WHERE TimeId = @TimeId ");

                                        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                                        {
                                            db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                                            {
                                                if (dr.Read())
                                                {
                                                    ResourceId = dr.GetGuid(0);
                                                    if (ResourceId.Equals(loggedInUser))
                                                    {
                                                        Found = true;
                                                    }
                                                    else
                                                    {
                                                        iErr = -18;
                                                    }
                                                }
                                                else
                                                {
                                                    Found = false;
                                                    iErr = -10;
                                                }
                                            }
                                        }
                                    }
                                    break;
                            }
                        }
                    }

                    // OutputBoolean copies Found, and OutputNumeric holds 0 or the code set above.
                    LoadProperty(OutputBooleanProperty, Found);
                    LoadProperty(OutputNumericProperty, iErr);
                    break;

                #endregion

                #region ValidateReferentEntities

                case "ValidateReferentEntities":

                    // Checks that the parent entity in _param1Guid still exists for resource
                    // _param2Guid, in the way each time type requires.
                    switch (_param1TimeType)
                    {
                        case TimeType.TaskTime:

                            // Task time: the resource needs a live assignment on the task, or the
                            // task must be marked as an open task.
                            sb.Append("SELECT 1 ");
                            sb.Append("FROM   taskassignment ta WITH (NOLOCK) ");
                            sb.Append("WHERE  ta.taskid = @parentEntityId ");
                            sb.Append("       AND ta.resourceid = @ResourceId ");
                            sb.Append("       AND ta.deleted = 0x0 ");
                            sb.Append("UNION  ");
                            sb.Append("SELECT 1 ");
                            sb.Append("FROM   tasks t WITH (NOLOCK) ");
                            sb.Append("WHERE  t.opentask = 0x1 ");
                            sb.Append("       AND t.taskid = @parentEntityId ");
                            break;
                        case TimeType.RequestTime:
                            // Request and standard time: the CROSS JOIN only confirms that both
                            // the parent row and the resource row exist; no link between them is
                            // tested.
                            sb.Append("SELECT 1 ");
                            sb.Append("   FROM   request req WITH (NOLOCK) ");
                            sb.Append("          CROSS JOIN resources r WITH (NOLOCK) ");
                            sb.Append("   WHERE  req.requestid = @parentEntityId ");
                            sb.Append("          AND r.resourceid = @ResourceId");
                            break;

                        case TimeType.StandardTime:
                            sb.Append("SELECT 1 ");
                            sb.Append("FROM   standardtask t WITH (NOLOCK) ");
                            sb.Append("       CROSS JOIN resources r WITH (NOLOCK) ");
                            sb.Append("WHERE  r.resourceid = @ResourceId ");
                            sb.Append("       AND t.taskid = @parentEntityId");
                            break;
                    }

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@parentEntityId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@resourceid", DbType.Guid, _param2Guid);
                        // ExecuteScalar yields null when no row comes back, and that is the only
                        // outcome mapped to false.
                        object temp = db.ExecuteScalar(cmd);
                        Found = temp == null ? false : true;
                    }

                    break;

                #endregion

                #region ValidateLockedInactiveTaskProject

                case "ValidateLockedInactiveTaskProject":

                    // Reads the project status, the resource's assignment lock, and the task's own
                    // open and lock flags for a live task in a live project.
                    sb.Append("SELECT p.projectstatus, ");
                    sb.Append("       ta.locked as IsTaskAssignmentLock, ");
                    sb.Append("       t.OpenTask, ");
                    sb.Append("       t.Locked as IsTaskLock ");
                    sb.Append("FROM   project p WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN tasks t WITH (NOLOCK) ");
                    sb.Append("         ON p.projectid = t.projectid ");
                    sb.Append("       LEFT JOIN taskassignment ta WITH (NOLOCK) ");
                    sb.Append("         ON t.taskid = ta.taskid ");
                    sb.Append("            AND ta.resourceid = @ResourceId ");
                    sb.Append("            AND ta.deleted = 0x0 ");
                    sb.Append("WHERE  p.deleted = 0x0 ");
                    sb.Append("       AND t.taskid = @TaskId ");
                    sb.Append("       AND t.Deleted = 0x0 ");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Found starts true, so a task that matches no row counts as allowed.
                            Found = true;
                            if (dr.Read())
                            {

                                // Any of three conditions sets Found to false. Status 'I' does,
                                // and so does a live assignment that is locked. An open task with
                                // no assignment does too, but only when the task itself is locked.
                                // The early returns skip the remaining checks once one fails.
                                if (!dr.IsDBNull("projectstatus") && dr.GetString("projectstatus") == "I")
                                {
                                    Found = false;
                                    return;
                                }
                                if (!dr.IsDBNull("IsTaskAssignmentLock") && dr.GetBoolean("IsTaskAssignmentLock"))
                                {
                                    Found = false;
                                    return;
                                }
                                // IsTaskAssignmentLock is NULL when the LEFT JOIN found no live
                                // assignment for the resource, and this is how having no
                                // assignment is detected.
                                if (dr.GetBoolean("OpenTask") && dr.IsDBNull("IsTaskAssignmentLock") && dr.GetBoolean("IsTaskLock"))
                                {
                                    Found = false;
                                }
                            }
                        }
                    }

                    break;

                #endregion

                #region Can adjust time

                case "CanAdjustTime":
                    switch (_param1TimeType)
                    {
                        case TimeType.TaskTime:
                            // Adjustment needs an original entry (no parent) that is approved and
                            // has adjustment status 0. The outer join looks for child adjustments
                            // not yet approved, so a NULL child status on the row read means none
                            // exists.
                            sb.Append("SELECT t2.approvalstatus AS childapprovalstatus ");
                            sb.Append("FROM   TIME t WITH (NOLOCK) ");
                            sb.Append("      LEFT OUTER JOIN TIME t2 WITH (NOLOCK) ");
                            sb.Append("        ON t2.adjustmenttimeparent = t.timeid ");
                            sb.Append("           AND t2.approvalstatus != 'A' ");
                            sb.Append("WHERE  t.timeid = @TimeId ");
                            sb.Append("      AND t.adjustmenttimeparent IS NULL ");
                            sb.Append("      AND t.approvalstatus = 'A' ");
                            sb.Append("      AND t.adjustmentstatus = 0x0 ");
                            break;
                        case TimeType.RequestTime:
                            sb.Append("SELECT t2.approvalstatus AS childapprovalstatus ");
                            sb.Append("FROM   requesttime t WITH (NOLOCK) ");
                            sb.Append("       LEFT OUTER JOIN requesttime t2 WITH (NOLOCK) ");
                            sb.Append("         ON t2.adjustmenttimeparent = t.requesttimeid ");
                            sb.Append("            AND t2.approvalstatus != 'A' ");
                            sb.Append("WHERE  t.requesttimeid = @TimeId ");
                            sb.Append("       AND t.adjustmenttimeparent IS NULL ");
                            sb.Append("       AND t.approvalstatus = 'A' ");
                            sb.Append("       AND t.adjustmentstatus = 0x0 ");
                            break;
                        case TimeType.StandardTime:
                            sb.Append("SELECT t2.approvalstatus AS childapprovalstatus ");
                            sb.Append("FROM   standardtasktime t WITH (NOLOCK) ");
                            sb.Append("       LEFT OUTER JOIN standardtasktime t2 WITH (NOLOCK) ");
                            sb.Append("         ON t2.adjustmenttimeparent = t.timeid ");
                            sb.Append("            AND t2.approvalstatus != 'A' ");
                            sb.Append("WHERE  t.timeid = @TimeId ");
                            sb.Append("       AND t.adjustmenttimeparent IS NULL ");
                            sb.Append("       AND t.approvalstatus = 'A' ");
                            sb.Append("       AND t.adjustmentstatus = 0x0 ");
                            break;
                    }
                    // Found is reset first, so a missing or non-qualifying entry answers false.
                    Found = false;
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TimeId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (reader.Read() && reader.IsDBNull("childapprovalstatus"))
                                Found = true;
                        }
                    }

                    break;

                #endregion

                #region Validate Code Option Values

                case "ValidateCodeOptionsValues":

                    Found = false;
                    // Found becomes true only if a live code detail with id _param1Guid exists
                    // under the code type in _param1String.
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, @"SELECT Top 1 1 FROM CodeDetail WITH (NOLOCK)
                WHERE CodeType = @CodeType AND CodeDetail = @CodeDetail AND Deleted = 0x0 "))
                    {
                        db.AddInParameter(cmd, "@CodeType", DbType.String, _param1String);
                        db.AddInParameter(cmd, "@CodeDetail", DbType.Guid, _param1Guid);

                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (reader.Read())
                                Found = true;
                        }
                    }
                    break;

                #endregion

                #region Entered Time Methods

                case "GetEnteredTimeProject":
                    // The three entered-time lookups share the GetEnteredTime helper and differ
                    // only in the scope code and, for assignments, a second id.
                    GetEnteredTime(db, "PRJ", _param1Guid);
                    break;

                case "GetEnteredTimeTask":
                    GetEnteredTime(db, "TSK", _param1Guid);
                    break;

                case "GetEnteredTimeTaskAssignment":
                    GetEnteredTime(db, "TSA", _param1Guid, _param2Guid);
                    break;

                #endregion Entered Time Methods

                #region Submit Time Restrictions

                case "GetSubmitTimeRestriction":

                    // Six empty buckets keyed 1 to 6. Each row from the procedure carries a
                    // message in column 0 and its bucket number in column 1, and a bucket number
                    // outside that range throws KeyNotFoundException.
                    timeOverlaps = new Dictionary<int, IList<string>>()
                    {
                        { 1, new List<string>() },
                        { 2, new List<string>() },
                        { 3, new List<string>() },
                        { 4, new List<string>() },
                        { 5, new List<string>() },
                        { 6, new List<string>() }
                    };
                    errList = new List<string>();

                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetSubmitTimeRestriction"))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndDate", DbType.DateTime, _param2DateTime);
                        using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (sdr.Read())
                            {
                                timeOverlaps[sdr.GetInt32(1)].Add(sdr.GetString(0));
                            }
                        }

                        // Each bucket collapses into one comma-joined string, so errList always
                        // holds six entries, with an empty string for each empty bucket.
                        errList.AddRange(timeOverlaps.Select(x => string.Join(", ", x.Value)));
                        // Found is true when any bucket produced a non-empty string.
                        Found = errList.Any(err => !String.IsNullOrEmpty(err));
                        LoadProperty(TimesheetSubmitRestrictionErrorsProperty, errList);
                    }
                    break;
                case "GetNonProjectTaskNWD":
                    // Collects non-working days in the week range for which auto time entry is
                    // enabled, each with its non-project task and the day's description. The four
                    // branches cover system-wide days from server settings, days of the
                    // workgroup's global workgroup, and days of parent workgroups that include
                    // children. The fourth covers days set on the workgroup itself. Each branch
                    // requires its own level's EnableAutoTimeEntry flag.
                    sb.Append(@"SELECT nwd.NonWorkingDate 'EntryDate', 
	                                   ss.NonProjectTaskId,
	                                   nwd.[Description]
                                FROM NonWorkingDaySettings nwd WITH (NOLOCK) 
                                CROSS JOIN ServerSettings ss WITH (NOLOCK) 
                                WHERE nwd.Type = 'SYS' 
                                      AND nwd.Deleted = 0X0 
	                                  AND ss.EnableAutoTimeEntry = 0x1 
                                      AND nwd.NonWorkingDate BETWEEN @StartWeek AND @EndWeek 
                                UNION 
                                SELECT nwd.NonWorkingDate 'EntryDate', 
	                                   gwg.NonProjectTaskId,
	                                   nwd.[Description]
                                FROM NonWorkingDaySettings nwd WITH (NOLOCK) 
                                INNER JOIN GlobalWorkGroup gwg WITH (NOLOCK) ON nwd.LevelId = gwg.GlobalWorkgroupId 
                                INNER JOIN Workgroup wg WITH (NOLOCK) ON wg.GlobalWorkgroupId = gwg.GlobalWorkgroupId 
                                WHERE nwd.Type = 'GWG' 
                                      AND nwd.Deleted = 0X0 
                                      AND wg.Deleted = 0X0 
                                      AND gwg.Deleted = 0X0 
                                      AND wg.WorkgroupId = @WorkgroupId 
	                                  AND gwg.EnableAutoTimeEntry = 0x1 
                                      AND nwd.NonWorkingDate BETWEEN @StartWeek AND @EndWeek 
                                UNION 
                                SELECT nwd.NonWorkingDate 'EntryDate', 
	                                   wg.NonProjectTaskId,
	                                   nwd.[Description]
                                FROM NonWorkingDaySettings nwd WITH (NOLOCK) 
                                INNER JOIN Workgroup wg WITH (NOLOCK) ON nwd.LevelId = wg.WorkgroupId 
                                INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON wg.WorkgroupId = wr.ParentWorkgroupId 
                                                                                      AND wg.IncludeChildren = 0x1 
                                WHERE wr.ChildWorkgroupId = @WorkgroupId 
                                      AND wg.Deleted = 0X0 
                                      AND nwd.Deleted = 0X0 
	                                  AND wg.EnableAutoTimeEntry = 0x1 
                                      AND nwd.NonWorkingDate BETWEEN @StartWeek AND @EndWeek 
                                UNION  
                                SELECT nwd.NonWorkingDate 'EntryDate', 
	                                   wg.NonProjectTaskId,
	                                   nwd.[Description]
                                FROM NonWorkingDaySettings nwd WITH (NOLOCK) 
                                     INNER JOIN Workgroup wg WITH (NOLOCK) ON wg.WorkgroupId = nwd.LevelId 
                                WHERE nwd.Type = 'WkG' 
                                      AND wg.WorkgroupId = @WorkgroupId 
                                      AND nwd.Deleted = 0X0 
                                      AND wg.Deleted = 0X0 
	                                  AND wg.EnableAutoTimeEntry = 0x1 
	                                  AND nwd.NonWorkingDate BETWEEN @StartWeek AND @EndWeek");

                    nonProjectTaskByNWD = new List<Tuple<DateTime, Guid, string>>();

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@StartWeek", DbType.DateTime, _param1DateTime);
                        db.AddInParameter(cmd, "@EndWeek", DbType.DateTime, _param2DateTime);
                        using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // UNION removes identical date, task and description triples, but the
                            // same date can still appear with different tasks from different
                            // levels.
                            while (sdr.Read())
                                nonProjectTaskByNWD.Add(new Tuple<DateTime, Guid, string>(sdr.GetDateTime(0), sdr.GetGuid(1), sdr.GetString(2)));
                        }
                    }
                    // The list is published through the NonProjectTaskByNWD property, and this
                    // case does not set Found.
                    NonProjectTaskByNWD = nonProjectTaskByNWD;
                    break;
                #endregion Submit Time Restrictions

                #region "Database: GetTime Methods for StandardTime"

                case "IsExistStandardTaskTime":

                    // Existence test on an exact DateBooked match, so the stored value must equal
                    // _param1DateTime including any time part.
                    sb.Append("SELECT 1 ");
                    sb.Append("FROM StandardTaskTime WITH (NOLOCK)");
                    sb.Append("WHERE TaskId = @TaskId ");
                    sb.Append("      AND ResourceId = @ResourceId ");
                    sb.Append("      AND DateBooked = @DateBooked ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param2Guid);
                        db.AddInParameter(cmd, "@DateBooked", DbType.DateTime, _param1DateTime);

                        // ExecuteScalar returns null when no row comes back, which OutputBoolean
                        // reports as false.
                        var existResult = db.ExecuteScalar(cmd);
                        LoadProperty(TimesheetCommand.OutputBooleanProperty, existResult != null);
                    }
                    break;

                case "GetLatestTimeSubmissionDateByResource":

                    // Latest date the resource has submitted for approval across standard, task
                    // and request time. MAX over an empty union yields NULL.
                    sb.Append(@"SELECT MAX(dt.DateBooked)
                                FROM
                                (
                                    SELECT DateBooked 'DateBooked'
                                    FROM StandardTaskTime WITH (NOLOCK)
                                    WHERE Resourceid = @ResourceId
                                          AND SubmittedForApproval = 0x1
                                    UNION
                                    SELECT TimeDate 'DateBooked'
                                    FROM Time WITH (NOLOCK)
                                    WHERE Resourceid = @ResourceId
                                          AND SubmittedForApproval = 0x1
                                    UNION
                                    SELECT StartTime 'DateBooked'
                                    FROM RequestTime WITH (NOLOCK)
                                    WHERE Resourceid = @ResourceId
                                          AND SubmittedForApproval = 0x1
                                ) dt;");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        object result = db.ExecuteScalar(cmd);
                        // NULL becomes DateTime.MinValue before the conversion to SmartDate.
                        LoadProperty(OutputDateProperty, (SmartDate)(result == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(result)));
                    }
                    break;


                #endregion

                #region "Timesheet Extension Methods for Week Capacity"

                case "GetResourceDailyCapacity":
                    // Daily capacity in the resource's time unit, capped by the maximum time per
                    // day. The workgroup and resource id come from ResourceInformation. The cap
                    // and rounding precision come from the MaxTimePerDayForTimeSheetResource and
                    // GetHourPercision helpers, through their OutputDecimal and OutputNumeric.
                    ResourceInformation resInfo = ResourceInformation.GetResourceInformation(_param1Guid);
                    decimal maxTimePerDay = MaxTimePerDayForTimeSheetResource(resInfo.WorkgroupId, resInfo.ResourceId).OutputDecimal;
                    int hourPrecision = GetHourPercision(resInfo.WorkgroupId).OutputNumeric;

                    sb.Append("SELECT HoursPerDay FROM FT_GetResourceCapacityPerDay(@ResourceId, 0X1)");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resInfo.ResourceId);
                        decimal totalCapacity = Convert.ToDecimal(db.ExecuteScalar(cmd));

                        // Capacity from the table function is used as it is when the unit is 'H'.
                        // Otherwise it is divided by the conversion-to-day factor and rounded away
                        // from zero to hourPrecision places. For example, 7.5 with a factor of 7.5
                        // and precision 2 gives 1.00, and a zero factor throws
                        // DivideByZeroException.
                        decimal plannedHours = resInfo.PlanningUnits.Time == "H" ? totalCapacity :
                            Decimal.Round(totalCapacity / resInfo.ConversionToDay, hourPrecision, MidpointRounding.AwayFromZero);
                        // The smaller of the cap and the capacity is returned; for example, a cap
                        // of 0.8 against 1.00 gives 0.8.
                        LoadProperty(TimesheetCommand.OutputDecimalProperty, maxTimePerDay < plannedHours ? maxTimePerDay : plannedHours);
                    }
                    break;

                #endregion

                    #region UnsubmittedRejectedTime

                case "GetUnsubmittedRejectedDateNotification":
                    // Reads the next unsubmitted date, the next rejected date and the minimum date
                    // in payroll for the resource.
                    sb.Append("SELECT UnsubmittedTime, RejectedTime, MinDateInPayroll FROM FT_GetNextUnSubmittedAndRejectedDate(@ResourceId)");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                var unsubmittedTime = string.Empty;
                                var rejectedTime = string.Empty;
                                var minDateInPayroll = string.Empty;

                                if (!dr.IsDBNull("UnsubmittedTime"))
                                {
                                    var time = dr.GetSmartDate("UnsubmittedTime").Date;
                                    // Dates are written as month/day/year with no zero padding;
                                    // for example, the seventh of March becomes '3/7/' followed by
                                    // the year. A NULL column leaves its part empty.
                                    unsubmittedTime = String.Format("{0}/{1}/{2}", time.Month, time.Day, time.Year);
                                }
                                if (!dr.IsDBNull("RejectedTime"))
                                {
                                    var time = dr.GetSmartDate("RejectedTime").Date;
                                    rejectedTime = String.Format("{0}/{1}/{2}", time.Month, time.Day, time.Year);
                                }
                                if (!dr.IsDBNull("MinDateInPayroll"))
                                {
                                    var time = dr.GetSmartDate("MinDateInPayroll").Date;
                                    minDateInPayroll = String.Format("{0}/{1}/{2}", time.Month, time.Day, time.Year);
                                }

                                // The three parts are joined by '|', so the output always contains
                                // two separators; all three NULL gives '||'. Found is not set by
                                // this case.
                                LoadProperty(OutputFieldProperty, unsubmittedTime + "|" + rejectedTime + "|" + minDateInPayroll);
                            }

                        }
                    }
                    break;

                #endregion

                case "GetTimeRestrictionInfo":
                    // Reads the planned-date and planned-effort restriction flags and the planned
                    // values at assignment, task and project level for one live task. Assignment
                    // columns come through a LEFT JOIN, so without a live assignment the flags and
                    // hours take their ISNULL defaults and the planned dates stay NULL.
                    sb.Append(@"SELECT P.ProjectId, P.Name as PName, P.AlternateName 'PAlternateName', ISNULL(ta.RestrictTimePlannedDates, 0x0) as TARestrictTimePlanDates
					                  , ISNULL(ta.RestrictTimePlannedEfforts, 0x0) as TARestrictTimePlanHours
					                  , T.RestrictTimePlannedDates as TaskRestrictTimePlanDates
					                  , T.RestrictTimePlannedEfforts as TaskRestrictTimePlanHours
					                  , P.RestrictTimePlannedDates as ProjRestrictTimePlanDates
					                  , p.RestrictTimePlannedEfforts as ProjRestrictTimePlanHours
					                  , TA.PlannedStart as TAPlannedStart
					                  , TA.PlannedFinish as TAPlannedFinish
					                  , T.PlannedStart as TaskPlannedStart
					                  , T.PlannedFinish as TaskPlannedFinish
					                  , P.PlannedStart as ProjPlannedStart
					                  , P.PlannedFinish as ProjPlannedFinish
					                  , ISNULL(TA.PlannedHours,0) as TAPlannedHours
					                  , T.PlannedHours as TaskPlannedHours
					                  , P.PlannedHours as ProjPlannedHours 
                                FROM Tasks T WITH (NOLOCK)
                                INNER JOIN Project P WITH (NOLOCK) ON P.ProjectId = T.ProjectID AND P.Deleted = 0x0
                                LEFT OUTER JOIN TaskAssignment TA WITH (NOLOCK) ON TA.TaskId = T.TaskId AND TA.ResourceId = @ResourceId AND TA.Deleted = 0x0
                                Where T.TaskId = @TaskId and T.Deleted = 0x0");
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, _param1Guid);
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid, _param2Guid);
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                               // Each restriction flag is true only when its column is present and
                               // set, so a NULL column counts as disabled.
                               var timeInfo = new TimeRestriction
                                {
                                    ProjectId = dr.GetNullableIdentityField("ProjectId", "PName", "PAlternateName"),
                                    TARestrictionPDEnabled = !dr.IsDBNull("TARestrictTimePlanDates")  && dr.GetNullableBoolean("TARestrictTimePlanDates").Value,
                                    TARestrictionPHEnabled = !dr.IsDBNull("TARestrictTimePlanHours") && dr.GetNullableBoolean("TARestrictTimePlanHours").Value,
                                    TaskRestrictionPDEnabled = !dr.IsDBNull("TaskRestrictTimePlanDates") && dr.GetNullableBoolean("TaskRestrictTimePlanDates").Value,
                                    TaskRestrictionPHEnabled = !dr.IsDBNull("TaskRestrictTimePlanHours") && dr.GetNullableBoolean("TaskRestrictTimePlanHours").Value,
                                    ProjectRestrictionPDEnabled = !dr.IsDBNull("ProjRestrictTimePlanDates") && dr.GetNullableBoolean("ProjRestrictTimePlanDates").Value,
                                    ProjectRestrictionPHEnabled = !dr.IsDBNull("ProjRestrictTimePlanHours") && dr.GetNullableBoolean("ProjRestrictTimePlanHours").Value,
                                    TAPlannedStart = (SmartDate)dr.GetSmartDate("TAPlannedStart").Date,
                                    TAPlannedFinish = (SmartDate)dr.GetSmartDate("TAPlannedFinish").Date,
                                    TaskPlannedStart = (SmartDate)dr.GetSmartDate("TaskPlannedStart").Date,
                                    TaskPlannedFinish = (SmartDate)dr.GetSmartDate("TaskPlannedFinish").Date,
                                    ProjectPlannedStart = (SmartDate)dr.GetSmartDate("ProjPlannedStart").Date,
                                    ProjectPlannedFinish = (SmartDate)dr.GetSmartDate("ProjPlannedFinish").Date,
                                    TAPlannedHours = dr.GetNullableDecimal("TAPlannedHours").Value,
                                    TaskPlannedHours = dr.GetNullableDecimal("TaskPlannedHours").Value,
                                    ProjectPlannedHours = dr.GetNullableDecimal("ProjPlannedHours").Value
                                };
                                // The object is loaded into TimeRestrictionInfo only when the task
                                // row exists, and this case does not set Found.
                                LoadProperty(TimeRestrictionInfoProperty, timeInfo);
                            }
                        }
                    }

                    break;

            }
        }
    }
}
