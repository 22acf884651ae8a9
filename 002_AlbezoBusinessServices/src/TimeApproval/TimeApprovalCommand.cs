/*
 * Runs one of four time-approval operations against the database, chosen by CommandType. A static
 * factory fills the command's properties and usually runs it through the CSLA data portal.
 * DataPortal_Execute then calls a stored procedure and writes results back onto the same instance.
 * Approve and reject report Success, inClosePeriod and HasTimeToApprove. The two read operations
 * fill TimeRecordItemList with TimeRecordItem objects built from reader rows. Callers read those
 * result properties from the returned command. For the data-portal paths, use the returned
 * instance rather than the one the factory built.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Csla;
using System.Xml.Linq;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Notifications;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Security.Principal;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.TimeApproval
{
    /// <summary>
    /// A CSLA command object whose inputs and outputs are the managed properties below. It has no
    /// state beyond one execution, so each factory call builds a new instance.
    /// </summary>
    [Serializable()]
    public class TimeApprovalCommand : CPCommandBase<TimeApprovalCommand>
    {
        #region enum
        /// <summary>
        /// Picks the switch branch in DataPortal_Execute. Approve and reject fall through to the
        /// same stored procedure and differ only in the Action and Reason values they send.
        /// </summary>
        public enum TimeApprovalCommandType
        {
            ApproveTimeRecords = 0,
            RejectTimeRecords = 1,
            GetTimeRecords = 2,
            GetTimeDetail = 3
        }
        #endregion enum
        #region property declarations
        /// <summary>
        /// Each public property except ExternalClient is backed by one of these registrations.
        /// Values are therefore held by CSLA's field manager rather than by private fields.
        /// </summary>
        public static readonly PropertyInfo<string> ActionProperty = RegisterProperty<string>(c => c.Action);
        public static readonly PropertyInfo<bool> AllRecordsProperty = RegisterProperty<bool>(c => c.AllRecords);
        public static readonly PropertyInfo<TimeApprovalCommandType> CommandTypeProperty = RegisterProperty<TimeApprovalCommandType>(c => c.CommandType);
        public static readonly PropertyInfo<bool> HasTimeToApproveProperty = RegisterProperty<bool>(c => c.HasTimeToApprove);
        public static readonly PropertyInfo<bool> inClosePeriodProperty = RegisterProperty<bool>(c => c.inClosePeriod);
        public static readonly PropertyInfo<string> ReasonProperty = RegisterProperty<string>(c => c.Reason);
        public static readonly PropertyInfo<bool> SuccessProperty = RegisterProperty<bool>(c => c.Success);
        public static readonly PropertyInfo<Guid> TimeIdProperty = RegisterProperty<Guid>(c => c.TimeId);
        public static readonly PropertyInfo<string> TimeIdsProperty = RegisterProperty<string>(c => c.TimeIds);
        /// <summary>
        /// Output of the two read commands. Each run assigns a fresh list before reading, so rows
        /// never pile up if a command instance is executed twice.
        /// </summary>
        public static readonly PropertyInfo<List<TimeRecordItem>> TimeRecordItemListProperty = RegisterProperty<List<TimeRecordItem>>(p => p.TimeRecordItemList);
        public static readonly PropertyInfo<string> TimeTypeProperty = RegisterProperty<string>(c => c.TimeType);
        public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
        #endregion

        #region properties
        public string Action
        {
            get { return ReadProperty(ActionProperty); }
            // Every setter here uses LoadProperty. It stores the value without running CSLA
            // authorization or business rules, so assignments from factories and from
            // DataPortal_Execute never fail on rule checks.
            set { LoadProperty(ActionProperty, value); }
        }
        public bool AllRecords
        {
            get { return ReadProperty(AllRecordsProperty); }
            set { LoadProperty(AllRecordsProperty, value); }
        }
        public TimeApprovalCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }
        /// <summary>
        /// A plain auto-property, not a registered CSLA property. It only matters for
        /// GetTimeRecords, where true switches row mapping to the external branch.
        /// </summary>
        public bool ExternalClient { get; set; }
        public bool HasTimeToApprove
        {
            get { return ReadProperty(HasTimeToApproveProperty); }
            set { LoadProperty(HasTimeToApproveProperty, value); }
        }
        public bool inClosePeriod
        {
            get { return ReadProperty(inClosePeriodProperty); }
            set { LoadProperty(inClosePeriodProperty, value); }
        }
        public string Reason
        {
            get { return ReadProperty(ReasonProperty); }
            set { LoadProperty(ReasonProperty, value); }
        }
        public bool Success
        {
            get { return ReadProperty(SuccessProperty); }
            // Private setter: only DataPortal_Execute changes it, and only the approve and reject
            // branches do so. For the read commands it stays at its default of false.
            private set { LoadProperty(SuccessProperty, value); }
        }
        public Guid TimeId
        {
            get { return ReadProperty(TimeIdProperty); }
            set { LoadProperty(TimeIdProperty, value); }
        }
        public string TimeIds
        {
            get { return ReadProperty(TimeIdsProperty); }
            set { LoadProperty(TimeIdsProperty, value); }
        }
        public List<TimeRecordItem> TimeRecordItemList
        {
            get { return ReadProperty(TimeRecordItemListProperty); }
            set { LoadProperty(TimeRecordItemListProperty, value); }
        }
        public string TimeType
        {
            get { return ReadProperty(TimeTypeProperty); }
            set { LoadProperty(TimeTypeProperty, value); }
        }
        public Guid UserId
        {
            get { return ReadProperty(UserIdProperty); }
            set { LoadProperty(UserIdProperty, value); }
        }
        #endregion
        #region static methods

        /// <summary>
        /// Builds an approve command with an empty reason and the caller's action code, then runs
        /// it through the data portal. Success and the two period flags are read from the returned
        /// instance.
        /// </summary>
        public static TimeApprovalCommand ApproveTimeRecords(Guid userId, string Ids, string action)
        {
            // security
            if (!TimeApprovalCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            TimeApprovalCommand cmd = new TimeApprovalCommand
            {
                CommandType = TimeApprovalCommandType.ApproveTimeRecords,
                UserId = userId,
                TimeIds = Ids,
                Reason = string.Empty,
                Action = action
            };

            return DataPortal.Execute<TimeApprovalCommand>(cmd);
        }

        /// <summary>
        /// The gate every factory checks before building a command. As written it returns true for
        /// any caller, so the SecurityException branches in the factories are not reached.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// Builds a detail lookup for one time entry of the given type. TimeType is sent as a
        /// fixed-length string parameter.
        /// </summary>
        public static TimeApprovalCommand GetTimeDetail(Guid userId, Guid timeId, string timetype)
        {
            // security
            if (!TimeApprovalCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            TimeApprovalCommand cmd = new TimeApprovalCommand
            {
                CommandType = TimeApprovalCommandType.GetTimeDetail,
                UserId = userId,
                TimeId = timeId,
                TimeType = timetype
            };

            // Calls DataPortal_Execute directly on the local instance instead of through
            // DataPortal.Execute, so the query runs in the caller's process. The same object is
            // returned with TimeRecordItemList filled.
            cmd.DataPortal_Execute();
            return cmd;
        }
        public static TimeApprovalCommand GetTimeRecords(Guid userId, bool AllRecords,bool externalClient = false)
        {
            // security
            if (!TimeApprovalCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            TimeApprovalCommand cmd = new TimeApprovalCommand
            {
                CommandType = TimeApprovalCommandType.GetTimeRecords,
                UserId = userId,
                AllRecords = AllRecords,
                ExternalClient = externalClient
            };
            return DataPortal.Execute<TimeApprovalCommand>(cmd);
        }

        /// <summary>
        /// Builds a reject command with the fixed action "r" and the caller's reason. If ids parse
        /// as XML, it raises a rejected-time notification before running the command through the
        /// data portal.
        /// </summary>
        public static TimeApprovalCommand RejectTimeRecords(Guid userId, string ids, string strReason)
        {
            // security
            if (!TimeApprovalCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            TimeApprovalCommand cmd = new TimeApprovalCommand
            {
                CommandType = TimeApprovalCommandType.RejectTimeRecords,
                UserId = userId,
                TimeIds = ids,
                Reason = strReason,
                Action = "r"
            };

            // Blank or whitespace ids return the unexecuted command. No notification is raised and
            // no procedure runs, so Success reads false.
            if (string.IsNullOrWhiteSpace(ids))
                return cmd;

            // Any exception while parsing the XML or creating the notification is swallowed. The
            // rejection still goes to the database either way. The notification is created before
            // that call and does not depend on its Success.
            try
            {
                XElement el = XElement.Parse(ids);
                RejectedTimePushNotification rtpn = new RejectedTimePushNotification();
                RejectedTimeEventInfo eif = new RejectedTimeEventInfo
                {
                    TimeIds = el.Elements("time").Select(x => Guid.Parse(x.Attribute("id").Value))
                };
                rtpn.Create(eif);
            }
            catch
            { }


            // Replaces cmd with the instance the data portal returns, which carries the results
            // set during execution.
            cmd = DataPortal.Execute<TimeApprovalCommand>(cmd);

            return cmd;
        }
        #endregion
        #region Csla methods
        /// <summary>
        /// Server-side body shared by all factories. Each branch builds its own stored-procedure
        /// command from a database object created per run, and writes results onto this instance.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            TimeRecordItem record = null;
            switch (this.CommandType)
            {
                case TimeApprovalCommandType.ApproveTimeRecords:
                case TimeApprovalCommandType.RejectTimeRecords:
                    // Approve and reject both go through ApproveRejectTime. The procedure tells
                    // them apart by @action, which RejectTimeRecords fixes to "r" and
                    // ApproveTimeRecords takes from its caller.
                    this.Success = false;
                    try
                    {
                        this.Success = false;

                        using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "ApproveRejectTime"))
                        {
                            db.AddInParameter(dbCommand, "@userid", DbType.Guid, this.UserId);
                            db.AddInParameter(dbCommand, "@action", DbType.String, this.Action);

                            // The language comes from CSLA's GlobalContext, not from a property of
                            // this command. It must be set in that context for the procedure to
                            // receive a value.
                            db.AddInParameter(dbCommand, "@Language", DbType.String, Csla.ApplicationContext.GlobalContext["Language"]);
                            db.AddInParameter(dbCommand, "@Reason", DbType.String, this.Reason);
                            db.AddInParameter(dbCommand, "@XMLString", DbType.String, this.TimeIds);
                            // Two boolean output parameters, read back only after ExecuteNonQuery
                            // returns.
                            db.AddOutParameter(dbCommand, "@InClosedPeriod", DbType.Boolean, 0);
                            db.AddOutParameter(dbCommand, "@HasTimeToApprove", DbType.Boolean, 0);

                            db.ExecuteNonQuery(dbCommand);
                            // Success is set before the outputs are read. If either cast of an
                            // output value throws, for example on a database null, the catch
                            // resets Success to false. True therefore means the call and both
                            // reads completed.
                            this.Success = true;
                            this.inClosePeriod = (bool)db.GetParameterValue(dbCommand, "InClosedPeriod");
                            this.HasTimeToApprove = (bool)db.GetParameterValue(dbCommand, "HasTimeToApprove");
                        }
                    }
                    catch (Exception)
                    {
                        this.Success = false;
                    }
                    break;
                case TimeApprovalCommandType.GetTimeDetail:
                    // Each row becomes one TimeRecordItem holding names, alternate names, codes,
                    // start time and adjusted hours. Ids such as TimeId are not read here, so they
                    // keep their defaults: Guid.Empty for TimeId and null for the nullable ids.
                    this.TimeRecordItemList = new List<TimeRecordItem>();
                    using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetTimeDetail"))
                    {
                        db.AddInParameter(dbCommand, "@USERID", DbType.Guid, this.UserId);
                        db.AddInParameter(dbCommand, "@TimeId", DbType.Guid, this.TimeId);
                        db.AddInParameter(dbCommand, "@TimeType", DbType.StringFixedLength, this.TimeType);
                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                        {
                            while (reader.Read())
                            {
                                record = new TimeRecordItem
                                {
                                    _resourcename = reader.GetString("Rname"),
                                    _resourcealtname = reader.GetString("Raltname"),
                                    _pname = reader.GetString("Pname"),
                                    _paltname = reader.GetString("Paltname"),
                                    _taskname = reader.GetString("Tname"),
                                    _timedate = reader.GetSmartDate("Timedate"),
                                    _regularvalue = reader.GetNullableDecimal("RH"),
                                    _overtimevalue = reader.GetNullableDecimal("OH"),
                                    _description = reader.GetString("Description"),
                                    _ename = reader.GetString("Ename"),
                                    _ealtname = reader.GetString("Ealtname"),
                                    _cname = reader.GetString("Cname"),
                                    _caltname = reader.GetString("Caltname"),
                                    _reqdesc = reader.GetString("Rtname"),
                                    _startTime = reader.GetDateTime("Starttime"),
                                    _TimeCode1 = reader.GetString("TimeCode1"),
                                    _TimeCode2 = reader.GetString("TimeCode2"),
                                    _TimeCode3 = reader.GetString("TimeCode3"),
                                    _CaptionCode1 = reader.GetString("CaptionCode1"),
                                    _CaptionCode2 = reader.GetString("CaptionCode2"),
                                    _CaptionCode3 = reader.GetString("CaptionCode3"),
                                    _requestNumber = reader.GetString("Requestnum"),
                                    _billingOfficeId = reader.GetGuid("BillingOfficeId"),
                                    _adjregularvalue = reader.GetNullableDecimal("PRH"),
                                    _adjovertimevalue = reader.GetNullableDecimal("POH"),
                                    _workLocationGroup = reader.GetString("WorkLocationGroup"),
                                    _workLocation = reader.GetString("WorkLocation"),
                                    _workCodeCategory = reader.GetString("WorkCodeCategory"),
                                    _workCode = reader.GetString("WorkCode")
                                };
                                this.TimeRecordItemList.Add(record);
                            }
                        }
                    }
                    break;
                case TimeApprovalCommandType.GetTimeRecords:
                    // Builds the result list from GetAllApproverTimesByResource, one
                    // TimeRecordItem per row. The mapping depends on ExternalClient.
                    this.TimeRecordItemList = new List<TimeRecordItem>();

                    // Fetches six page-content strings by numeric id into a dictionary keyed by
                    // string. ToDictionary throws if two entries share a key. Only the
                    // external-client mapping reads this dictionary, but it is fetched for both.
                    var staticValues = PageContentNameValueList.GetStrings(
                       90321,
                       90322,
                       90323,
                       90324,
                       63645,
                       63643).ToDictionary(x => x.Key, x => x.Value);

                    using (System.Data.Common.DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetAllApproverTimesByResource"))
                    {
                        db.AddInParameter(dbCommand, "@USERID", DbType.Guid, this.UserId);
                        db.AddInParameter(dbCommand, "@ALLTIme", DbType.Boolean, this.AllRecords);
                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                        {
                            while (reader.Read())
                            {
                                #region If internally called
                                // For internal callers, each related id is exposed only when its
                                // matching access column is true. Otherwise it is Guid.Empty, so a
                                // caller cannot tell "no access" apart from "no link".
                                if (!ExternalClient)
                                {
                                    record = new TimeRecordItem
                                    {
                                        _timeId = reader.GetGuid("tid"),
                                        _taskId = reader.GetBoolean("TaskAccess") ? reader.GetGuid("taid") : Guid.Empty,
                                        _pid = reader.GetBoolean("ProjectAccess") ? reader.GetGuid("pid") : Guid.Empty,
                                        _resourceId = reader.GetBoolean("ResourceAccess") ? reader.GetGuid("rid") : Guid.Empty,
                                        _requestid = reader.GetBoolean("RequestAccess") ? reader.GetGuid("requestid") : Guid.Empty,
                                        _engagementId = reader.GetBoolean("EngagementAccess") ? reader.GetGuid("engid") : Guid.Empty,
                                        _timedate = reader.GetSmartDate("booked"),
                                        _regularvalue = reader.GetNullableDecimal("RH"),
                                        _overtimevalue = reader.GetNullableDecimal("OH"),
                                        _resourceFullName = reader.GetString("ResourceFullName"),
                                        _taskname = reader.GetString("taskname"),
                                        _type = reader.GetString("type"),
                                        _projectFullName = reader.GetString("ProjectFullName"),
                                        _approvertype = reader.GetString("Approver"),
                                        _adjtimestatus = reader.GetString("adjtime"),
                                        _readonly = reader.GetBoolean("ReadOnly"),
                                        _engagementFullName = reader.GetString("EngagementFullName"),
                                        _customerFullName = reader.GetString("CustomerFullName"),
                                        _billable = reader.GetBoolean("billable"),
                                        _description = reader.GetString("tdescr"),
                                        _reqdesc = reader.GetString("ReqDesc"),
                                        _reqtypedesc = reader.GetString("ReqTypeDesc"),
                                        _productName = reader.GetString("ProductName"),
                                        _approvername = reader.GetString("ApproverName"),
                                    };
                                }
                                #endregion
                                #region If external client
                                else
                                {
                                    // For external clients, every id is read without access
                                    // checks. This branch also adds approver, customer,
                                    // work-group, work-code and work-location ids and names that
                                    // the internal branch leaves unset.
                                    record = new TimeRecordItem
                                    {
                                        _timeId = reader.GetGuid("tid"),
                                        _taskId = reader.GetGuid("taid"),
                                        _pid = reader.GetGuid("pid"),
                                        _resourceId = reader.GetGuid("rid"),
                                        _requestid = reader.GetGuid("requestid"),
                                        _engagementId = reader.GetGuid("engid"),
                                        _timedate = reader.GetSmartDate("booked"),
                                        _regularvalue = reader.GetNullableDecimal("RH"),
                                        _overtimevalue = reader.GetNullableDecimal("OH"),
                                        _resourceFullName = reader.GetString("ResourceFullName"),
                                        _taskname = reader.GetString("taskname"),
                                        _type = reader.GetString("type"),
                                        _projectFullName = reader.GetString("type") == "S" ? staticValues["63643"] : reader.GetString("type") == "R" ? reader.GetGuid("pid") == Guid.Empty ? staticValues["63645"] : reader.GetString("pname") : reader.GetString("ProjectFullName"),
                                        _approvertype = staticValues[reader.GetString("Approver")],
                                        _adjtimestatus = reader.GetString("adjtime"),
                                        _readonly = reader.GetBoolean("ReadOnly"),
                                        _engagementFullName = reader.GetString("EngagementFullName"),
                                        _customerFullName = reader.GetString("CustomerFullName"),
                                        _billable = reader.GetBoolean("billable"),
                                        _description = reader.GetString("tdescr"),
                                        _reqdesc = reader.GetString("ReqDesc"),
                                        _reqtypedesc = reader.GetString("ReqTypeDesc"),
                                        _productName = reader.GetString("ProductName"),
                                        _approvername = reader.GetString("ApproverName"),
                                        ApproverId = reader.GetGuid("ApproverId"),
                                        CustomerId = reader.GetGuid("cusid"),
                                        GlobalWorkGroupId = reader.GetGuid("GlobalWorkGroupId"),
                                        GlobalWorkGroup = reader.GetString("GlobalWorkgroupName"),
                                        WorkGroupId = reader.GetGuid("WorkGroupId"),
                                        WorkGroup = reader.GetString("WorkGroupName"),
                                        WorkCodeCategoryId = reader.GetGuid("WorkCodeCategoryId"),
                                        _workCodeCategory = reader.GetString("WorkCodeCategoryName"),
                                        WorkCodeId = reader.GetGuid("WorkCodeId"),
                                        _workCode = reader.GetString("WorkCodeName"),
                                        WorkLocationGroupId = reader.GetGuid("WorkLocationGroupId"),
                                        _workLocationGroup = reader.GetString("WorkLocationGroupName"),
                                        WorkLocationId = reader.GetGuid("WorkLocationId"),
                                        _workLocation = reader.GetString("WorkLocationName")
                                    };
                                }
                                #endregion
                                this.TimeRecordItemList.Add(record);
                            }
                        }
                    }
                    break;
                // Reached only by a CommandType value outside the enum's four members. It returns
                // with no database call and no properties changed.
                default:
                    return;
            }
        }
        #endregion Csla methods

    }
}
