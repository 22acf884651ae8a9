/*
 * Bundles per-resource reminder state into one object: counts, yes/no flags, workflow
 * descriptions, an item identifier and two timestamps. The fields are internal, so code in the
 * same assembly fills them in, while outside callers see only the matching get-only properties.
 * Each property returns its field unchanged. No method here loads, validates or recomputes
 * anything, so a caller reads whatever value was last written.
 */
using System;
using Csla;
using System.Data.SqlClient;

using Albezo.CommonServices.BO.Data;


namespace Albezo.BusinessServices.Reminder
{
    /// <summary>
    /// This object holds the different Reminders for the current Resource
    /// </summary>
    public class ResourceReminders
    {
        /// <summary>
        /// Starts as Guid.Empty, so an instance whose field was never assigned reports Guid.Empty
        /// from CheckedOutItem.
        /// </summary>
        internal Guid _CheckedOutItem = Guid.Empty;
        /// <summary>
        /// Counters start at zero and are plain ints, so any stored value, negative or large, is
        /// passed through unchanged.
        /// </summary>
        internal int _CheckedOutKMItems = 0;
        /// <summary>
        /// String fields have no initializer and start null, so DelegatedApproval and the WFDesc
        /// properties return null until assigned.
        /// </summary>
        internal string _DelegatedApproval;
        internal int _ExpiringSurveys = 0;
        /// <summary>
        /// Every bool field starts false, so an instance that was never filled reports no reminder
        /// of any kind through its Is properties.
        /// </summary>
        internal bool _IsApprovedExpRep = false;
        internal bool _IsApprovedKMAttAccessReq = false;
        internal bool _IsCreditApproval = false;
        internal bool _IsDemandApprovalFeature = false;
        internal bool _IsDemandScenario = false;
        internal bool _IsExpenseApprovalFeature = false;
        internal bool _IsExpReportApproval = false;
        internal bool _IsInvoiceApproval = false;
        internal bool _IsKBApproval = false;
        internal bool _IsKMReqApproval = false;
        internal bool _IsLogReport = false;
        internal bool _IsNewWebItem = false;
        internal bool _IsOppWorkflow = false;
        internal bool _IsPendingFinanceExpRep = false;
        internal bool _IsProjectWorkflow = false;
        internal bool _IsRejectedExpense = false;
        internal bool _IsRejectedExpRep = false;
        internal bool _IsRejectedKMAttAccessReq = false;
        internal bool _IsRejectedRequest = false;
        internal bool _IsRemindSponsor = false;
        internal bool _IsRequestWorkflow = false;
        internal bool _IsResourceReqWorkflow = false;
        internal bool _IsRMVFeature = false;
        internal bool _IsTasksLate = false;
        internal bool _IsTasksUnStatused = false;
        internal bool _IsTimeApproval = false;
        internal bool _IsUnSubExpense = false;
        internal bool _IsUnSubExpenseReports = false;
        internal bool _IsViewExpFeature = false;
        internal bool _IsViewInvoiceFeature = false;
        internal int _OpenCalls = 0;
        internal string _OppWFDesc;
        internal int _PendingSurveys = 0;
        internal string _ProjectWFDesc;
        /// <summary>
        /// SmartDate is a CSLA struct; without an initializer this field holds that struct's
        /// default value until assigned, and the same holds for _UnsubmittedTime.
        /// </summary>
        internal SmartDate _RejectedTime;
        /// <summary>
        /// A count of days held as an int, with no range applied here.
        /// </summary>
        internal int _RemindSponsorDays = 0;
        internal string _RequestWFDesc;
        internal string _ResourceReqWFDesc;
        internal SmartDate _UnsubmittedTime;

        #region Properties
        /// <summary>
        /// The properties are get-only and return the fields directly, so code outside the assembly
        /// cannot change an instance once it is filled.
        /// </summary>
        public Guid CheckedOutItem { get { return _CheckedOutItem; } }
        public int CheckedOutKMItems { get { return _CheckedOutKMItems; } }
        public string DelegatedApproval { get { return _DelegatedApproval; } }
        public int ExpiringSurveys { get { return _ExpiringSurveys; } }
        public bool IsApprovedExpRep { get { return _IsApprovedExpRep; } }
        public bool IsApprovedKMAttAccessReq { get { return _IsApprovedKMAttAccessReq; } }
        public bool IsCreditApproval { get { return _IsCreditApproval; } }
        public bool IsDemandApprovalFeature { get { return _IsDemandApprovalFeature; } }
        public bool IsDemandScenario { get { return _IsDemandScenario; } }
        public bool IsExpenseApprovalFeature { get { return _IsExpenseApprovalFeature; } }
        public bool IsExpReportApproval { get { return _IsExpReportApproval; } }
        public bool IsInvoiceApproval { get { return _IsInvoiceApproval; } }
        public bool IsKBApproval { get { return _IsKBApproval; } }
        public bool IsKMReqApproval { get { return _IsKMReqApproval; } }
        public bool IsLogReport { get { return _IsLogReport; } }
        public bool IsNewWebItem { get { return _IsNewWebItem; } }
        public bool IsOppWorkflow { get { return _IsOppWorkflow; } }
        public bool IsPendingFinanceExpRep { get { return _IsPendingFinanceExpRep; } }
        public bool IsProjectWorkflow { get { return _IsProjectWorkflow; } }
        public bool IsRejectedExpense { get { return _IsRejectedExpense; } }
        public bool IsRejectedExpRep { get { return _IsRejectedExpRep; } }
        public bool IsRejectedKMAttAccessReq { get { return _IsRejectedKMAttAccessReq; } }
        public bool IsRejectedRequest { get { return _IsRejectedRequest; } }
        public bool IsRemindSponsor { get { return _IsRemindSponsor; } }
        public bool IsRequestWorkflow { get { return _IsRequestWorkflow; } }
        public bool IsResourceReqWorkflow { get { return _IsResourceReqWorkflow; } }
        public bool IsRMVFeature { get { return _IsRMVFeature; } }
        public bool IsTasksLate { get { return _IsTasksLate; } }
        public bool IsTasksUnStatused { get { return _IsTasksUnStatused; } }
        public bool IsTimeApproval { get { return _IsTimeApproval; } }
        public bool IsUnSubExpense { get { return _IsUnSubExpense; } }
        public bool IsUnSubExpenseReports { get { return _IsUnSubExpenseReports; } }
        public bool IsViewExpFeature { get { return _IsViewExpFeature; } }
        public bool IsViewInvoiceFeature { get { return _IsViewInvoiceFeature; } }
        /// <summary>
        /// Returns the stored count as is; an unfilled instance reports zero here and from
        /// PendingSurveys and ExpiringSurveys.
        /// </summary>
        public int OpenCalls { get { return _OpenCalls; } }
        public string OppWFDesc { get { return _OppWFDesc; } }
        public int PendingSurveys { get { return _PendingSurveys; } }
        public string ProjectWFDesc { get { return _ProjectWFDesc; } }
        /// <summary>
        /// Because SmartDate is a struct, this getter returns a copy, and changing the returned
        /// value does not alter the stored field.
        /// </summary>
        public SmartDate RejectedTime { get { return _RejectedTime; } }
        public int RemindSponsorDays { get { return _RemindSponsorDays; } }
        public string RequestWFDesc { get { return _RequestWFDesc; } }
        public string ResourceReqWFDesc { get { return _ResourceReqWFDesc; } }
        public SmartDate UnsubmittedTime { get { return _UnsubmittedTime; } }
        #endregion
    }
}
