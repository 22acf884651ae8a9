/*
 * A read-only record for one time entry, filled by TimeApprovalCommand. The fields are internal,
 * so code in the same assembly sets them through object initializers, and callers outside it only
 * read them through getters. Which members hold data depends on the query that built the item. The
 * detail query fills short and alternate names, time codes, captions, start time, billing office
 * and adjusted hours. The list query fills ids, full names, approver and billing flags. Members
 * neither query sets keep their field defaults.
 */
using System;
using Csla;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.TimeApproval
{
    /// <summary>
    /// Holds no logic: every public member either returns a field unchanged or is an auto-property
    /// with an internal setter.
    /// </summary>
    public class TimeRecordItem
    {
        /// <summary>
        /// Each field's initializer is also the value a caller sees when the filling query does not
        /// read that column.
        /// </summary>
        internal decimal? _adjovertimevalue = (decimal?)null;
        internal decimal? _adjregularvalue = (decimal?)null;
        internal string _adjtimestatus = null;
        internal string _approvername = null;
        internal string _approvertype = null;
        internal bool _billable = false;
        internal Guid _billingOfficeId = Guid.Empty;
        internal string _caltname = null;
        internal string _CaptionCode1 = null;
        internal string _CaptionCode2 = null;
        internal string _CaptionCode3 = null;
        internal string _cname = null;
        internal string _customerFullName = null;
        internal string _description = null;
        internal string _ealtname = null;
        internal string _ename = null;
        internal string _engagementFullName = null;
        /// <summary>
        /// The nullable ids take three states. Null means the detail query did not read them.
        /// Guid.Empty means the internal list query hid them because the access flag was false. Any
        /// other value is a real id.
        /// </summary>
        internal Guid? _engagementId = (Guid?)null;
        internal decimal? _overtimevalue = (decimal?)null;
        internal string _paltname = null;
        internal Guid? _pid = (Guid?)null;
        internal string _pname = null;
        internal string _productName = null;
        internal string _projectFullName = null;
        internal bool _readonly = false;
        internal decimal? _regularvalue = (decimal?)null;
        internal string _reqdesc = null;
        internal string _reqtypedesc = null;
        internal Guid? _requestid = (Guid?)null;
        internal string _requestNumber = null;
        internal string _resourcealtname = null;
        internal string _resourceFullName = null;
        internal Guid? _resourceId = (Guid?)null;
        internal string _resourcename = null;
        /// <summary>
        /// DateTime.MinValue is what StartTime returns for items from the list query, which never
        /// reads Starttime.
        /// </summary>
        internal DateTime _startTime = DateTime.MinValue;
        internal Guid? _taskId = (Guid?)null;
        internal string _taskname = null;
        internal string _TimeCode1 = null;
        internal string _TimeCode2 = null;
        internal string _TimeCode3 = null;
        /// <summary>
        /// Starts as an empty SmartDate. Both queries overwrite it from their date column.
        /// </summary>
        internal SmartDate _timedate = new SmartDate();
        internal Guid _timeId = Guid.Empty;
        internal string _type = null;
        internal string _workCode = null;
        internal string _workCodeCategory = null;
        internal string _workLocation = null;
        internal string _workLocationGroup = null;

        public decimal? AdjOvertimeValue
        {
            get { return this._adjovertimevalue; }
        }
        public decimal? AdjRegularValue
        {
            get { return this._adjregularvalue; }
        }
        public string AdjTimeStatus
        {
            get { return this._adjtimestatus; }
        }
        /// <summary>
        /// Set only by the external-client list mapping. It stays Guid.Empty for internal list
        /// items and for detail items.
        /// </summary>
        public Guid ApproverId { get; internal set; }
        public string ApproverName
        {
            get { return this._approvername; }
        }
        public string ApproverType
        {
            get { return this._approvertype; }
        }
        public bool Billable
        {
            get { return _billable; }
        }
        public Guid BillingOfficeId
        {
            get { return this._billingOfficeId; }
        }
        public string CaptionCode1
        {
            get { return this._CaptionCode1; }
        }
        public string CaptionCode2
        {
            get { return this._CaptionCode2; }
        }
        public string CaptionCode3
        {
            get { return this._CaptionCode3; }
        }
        public string CustomerAltName
        {
            get { return this._caltname; }
        }
        public string CustomerFullName
        {
            get { return this._customerFullName; }
        }
        /// <summary>
        /// Like ApproverId, filled only by the external-client branch from the cusid column.
        /// </summary>
        public Guid CustomerId { get; internal set; }
        public string CustomerName
        {
            get { return this._cname; }
        }
        public string Description
        {
            get { return this._description; }
        }
        public string EngagementAltName
        {
            get { return this._ealtname; }
        }
        public string EngagementFullName
        {
            get { return this._engagementFullName; }
        }
        public Guid? EngagementId
        {
            get { return this._engagementId; }
        }
        public string EngagementName
        {
            get { return this._ename; }
        }
        /// <summary>
        /// Set only for external clients, along with the other internal-set work-group and
        /// work-location members below.
        /// </summary>
        public string GlobalWorkGroup { get; internal set; }
        public Guid GlobalWorkGroupId { get; internal set; }   
        public decimal? OvertimeValue
        {
            get { return this._overtimevalue; }
        }
        public string ProductName
        {
            get { return this._productName; }
        }
        public string ProjectAltName
        {
            get { return this._paltname; }
        }
        /// <summary>
        /// For external-client items this may be a localized page-content string rather than a
        /// project name, depending on the row's type.
        /// </summary>
        public string ProjectFullName
        {
            get { return this._projectFullName; }
        }
        /// <summary>
        /// Example: a detail item returns null here. An internal list row with ProjectAccess false
        /// returns Guid.Empty. An external list row returns the pid column unchanged.
        /// </summary>
        public Guid? ProjectId
        {
            get { return this._pid; }
        }
        public string ProjectName
        {
            get { return this._pname; }
        }
        /// <summary>
        /// Copied from the list query's ReadOnly column. The detail query leaves it false.
        /// </summary>
        public bool ReadOnly
        {
            get { return this._readonly; }
        }
        public decimal? RegularValue
        {
            get { return this._regularvalue; }
        }
        public string RequestDescription
        {
            get { return this._reqdesc; }
        }
        public Guid? RequestId
        {
            get { return this._requestid; }
        }
        public string RequestNumber
        {
            get { return _requestNumber; }
        }
        public string RequestTypeDescription
        {
            get { return this._reqtypedesc; }
        }
        public string ResourceAltName
        {
            get { return this._resourcealtname; }
        }
        public string ResourceFullName
        {
            get { return this._resourceFullName; }
        }
        public Guid? ResourceId
        {
            get { return this._resourceId; }
        }
        public string ResourceName
        {
            get { return this._resourcename; }
        }
        public DateTime StartTime
        {
            get { return this._startTime; }
        }
        public Guid? TaskId
        {
            get { return this._taskId; }
        }
        public string TaskName
        {
            get { return this._taskname; }
        }
        public string TimeCode1
        {
            get { return this._TimeCode1; }
        }
        public string TimeCode2
        {
            get { return this._TimeCode2; }
        }
        public string TimeCode3
        {
            get { return this._TimeCode3; }
        }
        /// <summary>
        /// Comes from the booked column for list items and from Timedate for detail items.
        /// </summary>
        public SmartDate TimeDate
        {
            get { return this._timedate; }
        }
        /// <summary>
        /// Guid.Empty for detail items, since only the list query reads tid.
        /// </summary>
        public Guid TimeId
        {
            get { return this._timeId; }
        }
        public string Type
        {
            get { return this._type; }
        }
        /// <summary>
        /// The list query fills this only for external clients, from WorkCodeName. The detail query
        /// fills it from WorkCode.
        /// </summary>
        public string WorkCode
        {
            get { return this._workCode; }
        }
        public string WorkCodeCategory
        {
            get { return this._workCodeCategory; }
        }
        /// <summary>
        /// Filled only by the external-client list mapping. It stays Guid.Empty otherwise, as do
        /// the other internal-set ids that follow.
        /// </summary>
        public Guid WorkCodeCategoryId { get; internal set; }
        public Guid WorkCodeId { get; internal set; }
        public string WorkGroup { get; internal set; }
        public Guid WorkGroupId { get; internal set; }    
        public string WorkLocation
        {
            get { return this._workLocation; }
        }
        public string WorkLocationGroup
        {
            get { return this._workLocationGroup; }
        }
        public Guid WorkLocationGroupId { get; internal set; }
        public Guid WorkLocationId { get; internal set; }
    }
}
