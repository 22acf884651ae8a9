/*
 * Clears a resource out of approver, manager and owner roles in the database, using a CSLA command
 * object. Each public static factory creates a new instance, stores its inputs in properties and
 * sets the private Action string. It then calls DataPortal_Execute directly, which switches on
 * Action to run one stored procedure, one query or a pair of UPDATE statements, and writes any
 * results back into the same instance. Callers read those results from the returned object: the
 * role flags, CanUnassignOutput with UnassignDateOutput, the delegation flags, ResourcesIdList or
 * HistoryId. Most replace and update actions move rows that point at ResourceId to a replacement,
 * and use a second statement where the replacement already holds the paired role.
 */
using System;
using System.Collections.Generic;
using System.Data;

using Csla;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using CPCache = Albezo.CommonServices.CPCache;
using System.Data.Common;
using System.Linq;
using System.Security;
using System.Text;


namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// The [Serializable] attribute and the CPCommandBase base type make this a CSLA command. The
    /// factories below never pass it through the data portal, though; they run it in the calling
    /// process and hand back the same instance with its results filled in.
    /// </summary>
    [Serializable]
    public class ResourceUnassignCommand : CPCommandBase<ResourceUnassignCommand>
    {

        #region Properties

        /// <summary>
        /// Each PropertyInfo field registers a managed property with CSLA. The matching accessors
        /// use ReadProperty and LoadProperty, which read and store the value directly without
        /// running authorization or business rules.
        /// </summary>
        public static readonly PropertyInfo<String> InputFieldProperty = RegisterProperty<String>(c => c.InputField);

        /// <summary>
        /// Action picks the case that DataPortal_Execute runs. It is private, so only the factories
        /// in this class set it. A value that matches no case makes DataPortal_Execute skip
        /// straight to disposing its locals.
        /// </summary>
        public static readonly PropertyInfo<String> ActionProperty = RegisterProperty<String>(p => p.Action);

        /// <summary>
        /// ResourceId is the resource being unassigned. In the replace and update cases it is the
        /// current holder whose rows are moved, and in CHECK_IF_CAN_UNASSIGN it is the resource
        /// whose workgroup history is read. The two delegation checks do not read it.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);

        public String InputField
        {
            get { return ReadProperty(InputFieldProperty); }
            set { LoadProperty(InputFieldProperty, value); }
        }

        private String Action
        {
            get { return ReadProperty(ActionProperty); }
            set { LoadProperty(ActionProperty, value); }
        }

        private Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// EffectiveDate is read by CHECK_IF_CAN_UNASSIGN, by GetHistoryIdByEffectiveDate, and by
        /// the two UpdateResourceApproval cases, which make no change at all when it is later than
        /// today.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(p => p.EffectiveDate);

        private SmartDate EffectiveDate
        {
            get { return ReadProperty(EffectiveDateProperty); }
            set { LoadProperty(EffectiveDateProperty, value); }
        }

        public System.Guid Rid { get; set; }

        /// <summary>
        /// ApproverType holds a column name of ManagerChanges, not a value.
        /// GetHistoryIdByEffectiveDate and SaveEffectiveDate splice it into their SQL text through
        /// QuoteColumnName, so it must name a real column or the statement fails when it runs.
        /// </summary>
        public string ApproverType { get; set; }

        public System.Guid ApproverId { get; set; }

        /// <summary>
        /// HistoryId is filled by GetHistoryIdByEffectiveDate and read by SaveEffectiveDate as the
        /// key of the row to update. It keeps its default when the lookup returns no row.
        /// </summary>
        public System.Guid HistoryId { get; set; }

        /// <summary>
        /// IsAlt picks which half of the resource list the two GetResourceList cases return. True
        /// returns rows whose delegate equals the given approver; false returns every other row.
        /// </summary>
        public bool IsAlt { get; set; }

        /// <summary>
        /// EngExpApp is the replacement for the engagement expense approver columns. EngAltExpApp
        /// is used only on engagements where EngExpApp already holds the paired column, so one
        /// person never fills both.
        /// </summary>
        public static readonly PropertyInfo<Guid> EngExpAppProperty = RegisterProperty<Guid>(p => p.EngExpApp);

        private Guid EngExpApp
        {
            get { return ReadProperty(EngExpAppProperty); }
            set { LoadProperty(EngExpAppProperty, value); }
        }

        public static readonly PropertyInfo<Guid> EngAltExpAppProperty = RegisterProperty<Guid>(p => p.EngAltExpApp);
        private Guid EngAltExpApp
        {
            get { return ReadProperty(EngAltExpAppProperty); }
            set { LoadProperty(EngAltExpAppProperty, value); }
        }

        /// <summary>
        /// EngAltTimeApp and EngTimeApp play the same two parts for the engagement time approver
        /// columns: EngTimeApp is the normal replacement and EngAltTimeApp the fallback.
        /// </summary>
        public static readonly PropertyInfo<Guid> EngAltTimeAppProperty = RegisterProperty<Guid>(p => p.EngAltTimeApp);
        private Guid EngAltTimeApp
        {
            get { return ReadProperty(EngAltTimeAppProperty); }
            set { LoadProperty(EngAltTimeAppProperty, value); }
        }

        public static readonly PropertyInfo<Guid> EngTimeAppProperty = RegisterProperty<Guid>(p => p.EngTimeApp);
        private Guid EngTimeApp
        {
            get { return ReadProperty(EngTimeAppProperty); }
            set { LoadProperty(EngTimeAppProperty, value); }
        }


        /// <summary>
        /// PrjTimeApp and PrjAltTimeApp are the replacement and fallback for the project
        /// second-level approval columns. They only affect projects that have secondlevelapproval
        /// set to 1.
        /// </summary>
        public static readonly PropertyInfo<Guid> PrjAltTimeAppProperty = RegisterProperty<Guid>(p => p.PrjAltTimeApp);
        private Guid PrjAltTimeApp
        {
            get { return ReadProperty(PrjAltTimeAppProperty); }
            set { LoadProperty(PrjAltTimeAppProperty, value); }
        }

        public static readonly PropertyInfo<Guid> PrjTimeAppProperty = RegisterProperty<Guid>(p => p.PrjTimeApp);
        private Guid PrjTimeApp
        {
            get { return ReadProperty(PrjTimeAppProperty); }
            set { LoadProperty(PrjTimeAppProperty, value); }
        }

        /// <summary>
        /// ResTimeApp serves three cases. It is the new time approver in
        /// UpdateResourceApprovalTimeApprover, the delegate to match in
        /// GetResourceListForTimeApprover, and the resource whose delegation row is read in
        /// CheckIfTimeApprovalIsDelegated.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResTimeAppProperty = RegisterProperty<Guid>(p => p.ResTimeApp);
        private Guid ResTimeApp
        {
            get { return ReadProperty(ResTimeAppProperty); }
            set { LoadProperty(ResTimeAppProperty, value); }
        }

        /// <summary>
        /// ResAltTimeApp receives the ResourceApproval rows that ResTimeApp cannot take over: its
        /// own row, and rows already delegated to it.
        /// </summary>
        public Guid ResAltTimeApp { get; set; }

        /// <summary>
        /// ResExpApp plays the same three parts as ResTimeApp, but for expense approval, delegation
        /// and resource lists.
        /// </summary>
        public Guid ResExpApp { get; set; }

        /// <summary>
        /// WorkgroupId is read only by the AssignedPlanningUnits case, which passes it to the
        /// stored procedure.
        /// </summary>
        public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(p => p.WorkgroupId);
        private Guid WorkgroupId
        {
            get { return ReadProperty(WorkgroupIdProperty); }
            set { LoadProperty(WorkgroupIdProperty, value); }
        }

        /// <summary>
        /// This flag and each bool property after it, down to ReportsTo, are outputs of
        /// CHECK_IF_APPROVER. Each one is true only when its matching procedure output is exactly
        /// 1.
        /// </summary>
        public static readonly PropertyInfo<bool> EngTimeApproverProperty = RegisterProperty<bool>(c => c.EngTimeApprover);
        public bool EngTimeApprover
        {
            get { return ReadProperty(EngTimeApproverProperty); }
            set { LoadProperty(EngTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> EngAltTimeApproverProperty = RegisterProperty<bool>(c => c.EngAltTimeApprover);
        public bool EngAltTimeApprover
        {
            get { return ReadProperty(EngAltTimeApproverProperty); }
            set { LoadProperty(EngAltTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> EngManagerProperty = RegisterProperty<bool>(c => c.EngManager);
        public bool EngManager
        {
            get { return ReadProperty(EngManagerProperty); }
            set { LoadProperty(EngManagerProperty, value); }
        }

        public static readonly PropertyInfo<bool> ResTimeApproverProperty = RegisterProperty<bool>(c => c.ResTimeApprover);
        public bool ResTimeApprover
        {
            get { return ReadProperty(ResTimeApproverProperty); }
            set { LoadProperty(ResTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> ResExpApproverProperty = RegisterProperty<bool>(c => c.ResExpApprover);
        public bool ResExpApprover
        {
            get { return ReadProperty(ResExpApproverProperty); }
            set { LoadProperty(ResExpApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> PrjManagerProperty = RegisterProperty<bool>(c => c.PrjManager);
        public bool PrjManager
        {
            get { return ReadProperty(PrjManagerProperty); }
            set { LoadProperty(PrjManagerProperty, value); }
        }

        public static readonly PropertyInfo<bool> EngExpApproverProperty = RegisterProperty<bool>(c => c.EngExpApprover);
        public bool EngExpApprover
        {
            get { return ReadProperty(EngExpApproverProperty); }
            set { LoadProperty(EngExpApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> EngAltExpApproverProperty = RegisterProperty<bool>(c => c.EngAltExpApprover);
        public bool EngAltExpApprover
        {
            get { return ReadProperty(EngAltExpApproverProperty); }
            set { LoadProperty(EngAltExpApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> PrjTimeApproverProperty = RegisterProperty<bool>(c => c.PrjTimeApprover);
        public bool PrjTimeApprover
        {
            get { return ReadProperty(PrjTimeApproverProperty); }
            set { LoadProperty(PrjTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> PrjAltTimeApproverProperty = RegisterProperty<bool>(c => c.PrjAltTimeApprover);
        public bool PrjAltTimeApprover
        {
            get { return ReadProperty(PrjAltTimeApproverProperty); }
            set { LoadProperty(PrjAltTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> InvSeclvlApproverProperty = RegisterProperty<bool>(c => c.InvSeclvlApprover);
        public bool InvSeclvlApprover
        {
            get { return ReadProperty(InvSeclvlApproverProperty); }
            set { LoadProperty(InvSeclvlApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> NonPrjTimeApproverProperty = RegisterProperty<bool>(c => c.NonPrjTimeApprover);
        public bool NonPrjTimeApprover
        {
            get { return ReadProperty(NonPrjTimeApproverProperty); }
            set { LoadProperty(NonPrjTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> BoSeclvlApproverProperty = RegisterProperty<bool>(c => c.BoSeclvlApprover);
        public bool BoSeclvlApprover
        {
            get { return ReadProperty(BoSeclvlApproverProperty); }
            set { LoadProperty(BoSeclvlApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> SalesRepProperty = RegisterProperty<bool>(c => c.SalesRep);
        public bool SalesRep
        {
            get { return ReadProperty(SalesRepProperty); }
            set { LoadProperty(SalesRepProperty, value); }
        }

        public static readonly PropertyInfo<bool> NonPrjAltTimeApproverProperty = RegisterProperty<bool>(c => c.NonPrjAltTimeApprover);
        public bool NonPrjAltTimeApprover
        {
            get { return ReadProperty(NonPrjAltTimeApproverProperty); }
            set { LoadProperty(NonPrjAltTimeApproverProperty, value); }
        }

        public static readonly PropertyInfo<bool> ThresholdExpApproverIdProperty = RegisterProperty<bool>(c => c.ThresholdExpApproverId);
        public bool ThresholdExpApproverId
        {
            get { return ReadProperty(ThresholdExpApproverIdProperty); }
            set { LoadProperty(ThresholdExpApproverIdProperty, value); }
        }
        public static readonly PropertyInfo<bool> HelpDeskMgrProperty = RegisterProperty<bool>(c => c.HelpDeskMgr);
        public bool HelpDeskMgr
        {
            get { return ReadProperty(HelpDeskMgrProperty); }
            set { LoadProperty(HelpDeskMgrProperty, value); }
        }

        public static readonly PropertyInfo<bool> IpimetricAssignProperty = RegisterProperty<bool>(c => c.IpimetricAssign);
        public bool IpimetricAssign
        {
            get { return ReadProperty(IpimetricAssignProperty); }
            set { LoadProperty(IpimetricAssignProperty, value); }
        }

        public static readonly PropertyInfo<bool> ReportsToProperty = RegisterProperty<bool>(c => c.ReportsTo);
        public bool ReportsTo
        {
            get { return ReadProperty(ReportsToProperty); }
            set { LoadProperty(ReportsToProperty, value); }
        }

        /// <summary>
        /// CanUnassignOutput is the result code of CHECK_IF_CAN_UNASSIGN. It stays 0 unless one of
        /// the blocking checks in that case assigns 4, 6 or 10.
        /// </summary>
        public static readonly PropertyInfo<Int16> CanUnassignOutputProperty = RegisterProperty<Int16>(c => c.CanUnassignOutput);
        public Int16 CanUnassignOutput
        {
            get { return ReadProperty(CanUnassignOutputProperty); }
            set { LoadProperty(CanUnassignOutputProperty, value); }
        }

        /// <summary>
        /// CanUnassignOutput by name: 4 a later transfer or activation (on UnassignDateOutput),
        /// 6 a termination or other blocking history row, 10 a future status (no date).
        /// </summary>
        public enum CanUnassignResult : short
        {
            /// <summary>
            /// The command writes plain numbers to CanUnassignOutput, not enum members, so casting
            /// the output to this enum gives CanUnassign whenever no check fired.
            /// </summary>
            CanUnassign = 0,
            UnassignError1 = 4,
            UnassignError2 = 6,
            UnassignError4 = 10
        }

        /// <summary>
        /// UnassignDateOutput is set together with codes 6 and 4 to the date of the blocking
        /// history row. With code 10 it is set to an empty SmartDate.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UnassignDateOutputProperty = RegisterProperty<SmartDate>(c => c.UnassignDateOutput);
        public SmartDate UnassignDateOutput
        {
            get { return ReadProperty(UnassignDateOutputProperty); }
            set { LoadProperty(UnassignDateOutputProperty, value); }
        }

        /// <summary>
        /// TimeApprovalDelegated is written by CheckIfTimeApprovalIsDelegated and read by
        /// UpdateResourceApprovalTimeApprover, so a check result can be passed straight into the
        /// update factory.
        /// </summary>
        public static readonly PropertyInfo<bool> TimeApprovalDelegatedProperty = RegisterProperty<bool>(c => c.TimeApprovalDelegated);
        public bool TimeApprovalDelegated
        {
            get { return ReadProperty(TimeApprovalDelegatedProperty); }
            set { LoadProperty(TimeApprovalDelegatedProperty, value); }
        }

        /// <summary>
        /// MyTimeDelegateId is only set by the delegation check when a non-empty delegate is found.
        /// The update writes it into delegatetimeapproverid on every row it moves.
        /// </summary>
        public static readonly PropertyInfo<Guid> MyTimeDelegateIdProperty = RegisterProperty<Guid>(c => c.MyTimeDelegateId);
        public Guid MyTimeDelegateId
        {
            get { return ReadProperty(MyTimeDelegateIdProperty); }
            set { LoadProperty(MyTimeDelegateIdProperty, value); }
        }
        /// <summary>
        /// ResourcesIdList stays null until a GetResourceList case runs. That case always assigns a
        /// new list, which is empty when the query returns no rows.
        /// </summary>
        private List<Guid> _resourcesIdList;
        public List<Guid> ResourcesIdList { get { return _resourcesIdList; } set { _resourcesIdList = value; } }

        /// <summary>
        /// ExpenseApprovalDelegated is false on every new instance, and only
        /// CheckIfExpenseApprovalIsDelegated sets it to true.
        /// </summary>
        public bool ExpenseApprovalDelegated { get; set; }

        public Guid MyExpenseDelegateId { get; set; }

        public Guid ResAltExpApp { get; set; }

        /// <summary>
        /// ResInvApp and ResAltInvApp are typed Object, but UpdateEngagementBillingManager stores
        /// Guids in them and they are sent as DbType.Guid parameters.
        /// </summary>
        public Object ResInvApp { get; set; }

        public Object ResAltInvApp { get; set; }

        /// <summary>
        /// ResSecLevApp replaces ResourceId as the engagement second-level approver.
        /// ResAltSecLevApp is used where ResSecLevApp is already the billing manager.
        /// </summary>
        public Guid ResSecLevApp { get; set; }
        public Guid ResAltSecLevApp { get; set; }

        /// <summary>
        /// SalesRepId, HelpDeskMgrId and ReportsToId are each the single replacement value for
        /// their one-statement update. None of those updates has a fallback.
        /// </summary>
        public Guid SalesRepId { get; set; }

        public Guid HelpDeskMgrId { get; set; }

        public Guid ReportsToId { get; set; }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// The constructor leaves every property at its default. Each factory then fills in only
        /// the properties its action reads.
        /// </summary>
        public ResourceUnassignCommand() { }

        #endregion Constructors

        /// <summary>
        /// CanExecuteCommand returns true unconditionally, so the SecurityException guard at the
        /// top of every factory never throws with this body.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// Execute stores InputField but sets no Action. DataPortal_Execute therefore matches no
        /// case, disposes its locals and returns the object with only InputField set.
        /// </summary>
        public static ResourceUnassignCommand Execute(String inputField)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.InputField = inputField;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// All factories follow the same pattern: build a new instance, set the inputs and Action,
        /// then call DataPortal_Execute directly. The call runs synchronously in the caller's
        /// process, and the filled instance is returned. This one fills the nineteen role flags for
        /// resourceId.
        /// </summary>
        public static ResourceUnassignCommand CheckIfApprover(Guid resourceId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "CHECK_IF_APPROVER";
            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// CheckIfCanUnassign returns CanUnassignOutput as 0 when unassigning on effectiveDate is
        /// allowed. Otherwise it returns 4, 6 or 10, with UnassignDateOutput giving the blocking
        /// date where there is one.
        /// </summary>
        public static ResourceUnassignCommand CheckIfCanUnassign(Guid resourceId, SmartDate effectiveDate)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "CHECK_IF_CAN_UNASSIGN";
            cmd.ResourceId = resourceId;
            cmd.EffectiveDate = effectiveDate;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// ReplaceEngagementTimeApprover points every engagement whose primary time approver is
        /// resourceId at engTimeApp. engAltTimeApp is used instead on engagements whose alternate
        /// is already engTimeApp.
        /// </summary>
        public static ResourceUnassignCommand ReplaceEngagementTimeApprover(Guid resourceId, Guid engTimeApp, Guid engAltTimeApp)
        {
            if (!ResourceUnassignCommand.CanExecuteCommand())  throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "ReplaceEngagementTimeApprover";
            cmd.ResourceId = resourceId;
            cmd.EngTimeApp = engTimeApp;
            cmd.EngAltTimeApp = engAltTimeApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// ReplaceEngagementAltTimeApprover mirrors the primary version for the alternate column.
        /// engTimeApp replaces resourceId unless it is already the primary approver, in which case
        /// engAltTimeApp is used.
        /// </summary>
        public static ResourceUnassignCommand ReplaceEngagementAltTimeApprover(Guid resourceId, Guid engTimeApp, Guid engAltTimeApp)
        {
            if (!ResourceUnassignCommand.CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "ReplaceEngagementAltTimeApprover";
            cmd.ResourceId = resourceId;
            cmd.EngTimeApp = engTimeApp;
            cmd.EngAltTimeApp = engAltTimeApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// ReplaceProjectTimeApprover applies the same primary and fallback rule to projects'
        /// second-level approver columns, limited to projects with second-level approval turned on.
        /// </summary>
        public static ResourceUnassignCommand ReplaceProjectTimeApprover(Guid resourceId, Guid prjTimeApp, Guid prjAltTimeApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "ReplaceProjectTimeApprover";
            cmd.ResourceId = resourceId;
            cmd.PrjTimeApp = prjTimeApp;
            cmd.PrjAltTimeApp = prjAltTimeApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// ReplaceProjectAltTimeApprover handles the alternate second-level column. prjAltTimeApp
        /// goes only to projects whose primary second-level approver is already prjTimeApp.
        /// </summary>
        public static ResourceUnassignCommand ReplaceProjectAltTimeApprover(Guid resourceId, Guid prjTimeApp, Guid prjAltTimeApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "ReplaceProjectAltTimeApprover";
            cmd.ResourceId = resourceId;
            cmd.PrjTimeApp = prjTimeApp;
            cmd.PrjAltTimeApp = prjAltTimeApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// ReplaceEngagementExpenseApprover moves the engagement expense approver from resourceId
        /// to engExpApp. engAltExpApp is used where the alternate expense approver is already
        /// engExpApp.
        /// </summary>
        public static ResourceUnassignCommand ReplaceEngagementExpenseApprover(Guid resourceId, Guid engExpApp, Guid engAltExpApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();

            cmd.Action = "ReplaceEngagementExpenseApprover";
            cmd.ResourceId = resourceId;
            cmd.EngExpApp = engExpApp;
            cmd.EngAltExpApp = engAltExpApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// ReplaceEngagementAltExpenseApprover does the same for the alternate expense approver
        /// column, falling back to engAltExpApp where the primary is already engExpApp.
        /// </summary>
        public static ResourceUnassignCommand ReplaceEngagementAltExpenseApprover(Guid resourceId, Guid engExpApp, Guid engAltExpApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "ReplaceEngagementAltExpenseApprover";
            cmd.ResourceId = resourceId;
            cmd.EngExpApp = engExpApp;
            cmd.EngAltExpApp = engAltExpApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        public static ResourceUnassignCommand UndoDelegateTimeApprover(Guid resourceId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UndoDelegateTimeApprover";
            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        public static ResourceUnassignCommand UndoDelegateExpenseApprover(Guid resourceId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UndoDelegateExpenseApprover";
            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// GetResourceListForTimeApprover fills ResourcesIdList with the non-deleted resources
        /// whose time approver is resourceId. isAlt picks whether it returns those delegated to
        /// resTimeApp or all the rest.
        /// </summary>
        public static ResourceUnassignCommand GetResourceListForTimeApprover(Guid resourceId, Guid resTimeApp, Boolean isAlt)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "GetResourceListForTimeApprover";
            cmd.ResourceId = resourceId;
            cmd.ResTimeApp = resTimeApp;
            cmd.IsAlt = isAlt;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// GetResourceListForExpenseApprover is the expense counterpart: it splits resourceId's
        /// expense-approved resources on whether their expense delegate is resExpApp.
        /// </summary>
        public static ResourceUnassignCommand GetResourceListForExpenseApprover(Guid resourceId, Guid resExpApp, Boolean isAlt)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "GetResourceListForExpenseApprover";
            cmd.ResourceId = resourceId;
            cmd.ResExpApp = resExpApp;
            cmd.IsAlt = isAlt;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// effeDate is compared with a column whose time has been stripped, so only a date with no
        /// time part can match. approverType must name a ManagerChanges column.
        /// </summary>
        public static ResourceUnassignCommand GetHistoryIdByEffectiveDate(Guid rid, Guid resoureceId, SmartDate effeDate, string approverType, Guid approverId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "GetHistoryIdByEffectiveDate";
            cmd.Rid = rid;
            cmd.ResourceId = resoureceId;
            cmd.EffectiveDate = effeDate;
            cmd.ApproverType = approverType;
            cmd.ApproverId = approverId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// SaveEffectiveDate writes approverId into the approverType column of the ManagerChanges
        /// row with the given historyId, which GetHistoryIdByEffectiveDate can supply. Only
        /// approverType, approverId and historyId reach the SQL.
        /// </summary>
        public static ResourceUnassignCommand SaveEffectiveDate(Guid rid, Guid resoureceId, SmartDate effeDate, string approverType, Guid approverId, Guid historyId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "SaveEffectiveDate";
            cmd.Rid = rid;
            cmd.ResourceId = resoureceId;
            cmd.EffectiveDate = effeDate;
            cmd.ApproverType = approverType;
            cmd.ApproverId = approverId;
            cmd.HistoryId = historyId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// UpdateResourceApprovalTimeApprover moves ResourceApproval rows from resId to resTimeApp
        /// or resAltTimeApp. It also records the delegate when bTimeApprovalDelegated is true, and
        /// does nothing when effeDate is later than today.
        /// </summary>
        public static ResourceUnassignCommand UpdateResourceApprovalTimeApprover(SmartDate effeDate, bool bTimeApprovalDelegated, Guid resId, Guid myTimeDelegateId, Guid resTimeApp, Guid resAltTimeApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateResourceApprovalTimeApprover";
            cmd.EffectiveDate = effeDate;
            cmd.TimeApprovalDelegated = bTimeApprovalDelegated;
            cmd.ResourceId = resId;
            cmd.MyTimeDelegateId = myTimeDelegateId;
            cmd.ResTimeApp = resTimeApp;
            cmd.ResAltTimeApp = resAltTimeApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// UpdateResourceApprovalExpenseApprover is the expense counterpart. It follows the same
        /// date rule and the same delegated and undelegated split.
        /// </summary>
        public static ResourceUnassignCommand UpdateResourceApprovalExpenseApprover(SmartDate effeDate, bool bExpenseApprovalDelegated, Guid resId, Guid myExpenseDelegateId, Guid resExpApp, Guid resAltExpApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateResourceApprovalExpenseApprover";
            cmd.EffectiveDate = effeDate;
            cmd.ExpenseApprovalDelegated = bExpenseApprovalDelegated;
            cmd.ResourceId = resId;
            cmd.MyExpenseDelegateId = myExpenseDelegateId;
            cmd.ResExpApp = resExpApp;
            cmd.ResAltExpApp = resAltExpApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The Guids are stored in the Object-typed properties. The case reads them back as
        /// DbType.Guid parameters.
        /// </summary>
        public static ResourceUnassignCommand UpdateEngagementBillingManager(Guid resInvApp, Guid resAltInvApp, Guid resId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateEngagementBillingManager";
            cmd.ResInvApp = resInvApp;
            cmd.ResAltInvApp = resAltInvApp;
            cmd.ResourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// UpdateEngagementSecondLevelApprover replaces resId as the engagement second-level
        /// approver. resAltSecLevApp is used where resSecLevApp is already the billing manager.
        /// </summary>
        public static ResourceUnassignCommand UpdateEngagementSecondLevelApprover(Guid resSecLevApp, Guid resAltSecLevApp, Guid resId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateEngagementSecondLevelApprover";
            cmd.ResSecLevApp = resSecLevApp;
            cmd.ResAltSecLevApp = resAltSecLevApp;
            cmd.ResourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;

        }

        /// <summary>
        /// UpdateOpportunitySalesRep reassigns only opportunities that have no outcome recorded;
        /// closed ones keep resId as their sales rep.
        /// </summary>
        public static ResourceUnassignCommand UpdateOpportunitySalesRep(Guid salesRep, Guid resId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateOpportunitySalesRep";
            cmd.SalesRepId = salesRep;
            cmd.ResourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// UpdateHelpDeskManager replaces resId as manager on every helpdesk row that names it,
        /// with no other filter.
        /// </summary>
        public static ResourceUnassignCommand UpdateHelpDeskManager(Guid helpDeskMgr, Guid resId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateHelpDeskManager";
            cmd.HelpDeskMgrId = helpDeskMgr;
            cmd.ResourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// UpdateResourcesReportsTo re-points the reportsto column only for resources that have a
        /// non-historical workgroupmember row.
        /// </summary>
        public static ResourceUnassignCommand UpdateResourcesReportsTo(Guid reportsTo, Guid resId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "UpdateResourcesReportsTo";
            cmd.ReportsToId = reportsTo;
            cmd.ResourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// CheckIfTimeApprovalIsDelegated asks whether resTimeApp has a time delegate. The answer
        /// comes back in TimeApprovalDelegated and MyTimeDelegateId.
        /// </summary>
        public static ResourceUnassignCommand CheckIfTimeApprovalIsDelegated(Guid resTimeApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "CheckIfTimeApprovalIsDelegated";
            cmd.ResTimeApp = resTimeApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// CheckIfExpenseApprovalIsDelegated asks whether resExpApp has an expense delegate. The
        /// answer comes back in ExpenseApprovalDelegated and MyExpenseDelegateId.
        /// </summary>
        public static ResourceUnassignCommand CheckIfExpenseApprovalIsDelegated(Guid resExpApp)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "CheckIfExpenseApprovalIsDelegated";
            cmd.ResExpApp = resExpApp;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// AssignedPlanningUnits runs the planning-unit procedure for the workgroup and resource,
        /// then drops cached workgroup and resource info so later reads reload it.
        /// </summary>
        public static ResourceUnassignCommand AssignedPlanningUnits(Guid workgroupId,Guid resourceId)
        {
            if (!CanExecuteCommand()) throw new SecurityException("Not authorized to execute command");

            ResourceUnassignCommand cmd = new ResourceUnassignCommand();
            cmd.Action = "AssignedPlanningUnits";
            cmd.WorkgroupId = workgroupId;
            cmd.ResourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// QuoteColumnName wraps a name in square brackets and doubles any closing bracket, so the
        /// text stays a single identifier. For example, "a]b" becomes "[a]]b]", and a null name
        /// becomes "[]".
        /// </summary>
        private static string QuoteColumnName(string columnName)
        {
            return "[" + (columnName ?? string.Empty).Replace("]", "]]") + "]";
        }

        /// <summary>
        /// DataPortal_Execute runs exactly one case per call, chosen by Action. Each case builds
        /// its own DbCommand from the shared database object and writes its outputs to this
        /// instance's properties. The readers, command and connection are disposed after the
        /// switch.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            #region Local variables
            // nullGuid is passed as @gNullId or @NullId. ISNULL uses it to turn a NULL delegate
            // column into a comparable value; without it, NULL compared with any parameter is
            // unknown, and those rows would fall into neither half of an equal/not-equal split.
            Guid nullGuid = new Guid("00000000-0000-0000-0000-000000000000");
            // ignoreId is passed as @sIgnoreId. The history lookup leaves out rows whose chosen
            // approver column holds exactly this value.
            Guid ignoreId = new Guid("11111111-1111-1111-1111-111111111111");
            var database = CPUtilities.CreateDatabase();
            var conn = (SqlConnection)database.CreateConnection();
            // The readers are declared outside the switch so the disposal after it covers
            // whichever case opened them. Only CHECK_IF_CAN_UNASSIGN ever sets dr2.
            CPSafeDataReader dr = null, dr2 = null;
            // One builder is shared by all cases. Each case starts from an empty builder, and a
            // case that issues a second statement clears it first so the two SQL texts do not run
            // together.
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            DbCommand cmd = null;
            #endregion

            // loggedInUserId is parsed before the switch for every action, so GlobalContext must
            // hold a "LoggedInUser" entry whose string form is a Guid. Otherwise constructing the
            // Guid throws before any case runs. Only AssignedPlanningUnits uses the value.
            Guid loggedInUserId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

            string action = Action;

            #region Switch block

            // C# string switches compare ordinally and case-sensitively, so Action must match a
            // label exactly, whether it is upper-case with underscores or PascalCase.
            switch (action)
            {
                #region CheckIfTimeAndExpenseApprover

                // The procedure reports nineteen roles as Int16 output parameters. A size of 0 is
                // enough because Int16 has a fixed width.
                case "CHECK_IF_APPROVER":
                    cmd = CPUtilities.GetStoredProcCommand(database, "CheckIfApprover");
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddOutParameter(cmd, "@engtimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@engalttimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@prjManager", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@engexpApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@engaltexpApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@prjtimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@prjalttimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@restimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@resexpApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@nonprjtimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@engManager", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@invseclvlApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@boseclvlApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@salesRep", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@nonprjalttimeApprover", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@thresholdExpId", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@heldeskMgr", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@ipimetricassign", DbType.Int16, 0);
                    database.AddOutParameter(cmd, "@reportsTo", DbType.Int16, 0);
                    database.ExecuteNonQuery(cmd);

                    // Each flag is true only for the value 1; 0, 2 or any other number gives
                    // false. A NULL output comes back as DBNull, which Convert.ToInt16 rejects
                    // with an exception, so the procedure must set every output.
                    EngTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@engtimeApprover")) == 1;
                    EngAltTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@engalttimeApprover")) == 1;
                    PrjManager = Convert.ToInt16(database.GetParameterValue(cmd, "@prjManager")) == 1;
                    EngExpApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@engexpApprover")) == 1;
                    EngAltExpApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@engaltexpApprover")) == 1;
                    PrjTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@prjtimeApprover")) == 1;
                    PrjAltTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@prjalttimeApprover")) == 1;
                    ResTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@restimeApprover")) == 1;
                    ResExpApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@resexpApprover")) == 1;
                    NonPrjTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@nonprjtimeApprover")) == 1;
                    EngManager = Convert.ToInt16(database.GetParameterValue(cmd, "@engManager")) == 1;
                    InvSeclvlApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@InvSeclvlApprover")) == 1;
                    BoSeclvlApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@boSeclvlApprover")) == 1;
                    SalesRep = Convert.ToInt16(database.GetParameterValue(cmd, "@salesRep")) == 1;
                    NonPrjAltTimeApprover = Convert.ToInt16(database.GetParameterValue(cmd, "@nonprjalttimeApprover")) == 1;
                    ThresholdExpApproverId = Convert.ToInt16(database.GetParameterValue(cmd, "@thresholdExpId")) == 1;
                    HelpDeskMgr = Convert.ToInt16(database.GetParameterValue(cmd, "@heldeskMgr")) == 1;
                    IpimetricAssign = Convert.ToInt16(database.GetParameterValue(cmd, "@ipimetricassign")) == 1;
                    ReportsTo = Convert.ToInt16(database.GetParameterValue(cmd, "@reportsto")) == 1;
                    break;

                #endregion CheckIfTimeAndExpenseApprover

                #region CheckIFCanUnassign

                case "CHECK_IF_CAN_UNASSIGN":
                    // The query takes the resource's history rows dated on or before
                    // EffectiveDate, with the time dropped on both sides. They are sorted newest
                    // first, and rows on the same instant are ordered by CreatedOn. WITH (NOLOCK)
                    // reads without shared locks, so rows from uncommitted transactions can
                    // appear.
                    sb.Append("SELECT WorkgroupHistoryMemberType, dbo.F_DropTime(EffectiveDate) AS effectivedate, effectivedate AS effdateorder, Updated ");
                    sb.Append("FROM WorkgroupHistoryMember WITH (NOLOCK) ");
                    sb.Append("WHERE ResourceId = @ResourceId AND dbo.F_Droptime(EffectiveDate)<= dbo.F_DropTime(@EffectiveDate) ");
                    sb.Append("ORDER BY effdateorder DESC, CreatedOn DESC ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, EffectiveDate);
                    dr = new CPSafeDataReader(database.ExecuteReader(cmd));

                    // With at least one row, the newest row becomes the starting candidate. With
                    // none, the else branch looks for history on any date.
                    if (dr.Read())
                    {
                        string workgroupMemberStatus = dr.GetString("WorkgroupHistoryMemberType");
                        SmartDate tmpEffectiveDate = dr.GetSmartDate("effectiveDate");
                        bool bUpdated = dr.GetBoolean("Updated");

                        // The loop skips rows dated today or earlier that are not Updated, and
                        // stops at the first row dated after today or marked Updated. The
                        // condition is checked before Read, so Read runs only when the current row
                        // is being skipped, and when rows run out the last row read stays the
                        // candidate. Example: a non-updated "del" two days ago and an updated
                        // "act" ten days ago; the loop skips the del and stops on the act.
                        while ((tmpEffectiveDate.Date <= DateTime.Now.Date && !bUpdated) && dr.Read())
                        {
                            workgroupMemberStatus = dr.GetString("WorkgroupHistoryMemberType");
                            tmpEffectiveDate = dr.GetSmartDate("effectiveDate");
                            bUpdated = dr.GetBoolean("Updated");
                        }

                        // Neither act, trf, uns nor an updated del on or after the effective date
                        if (workgroupMemberStatus != "act" && workgroupMemberStatus != "trf" && workgroupMemberStatus != "uns" && !((EffectiveDate <= tmpEffectiveDate && workgroupMemberStatus == "del") && bUpdated))
                        {
                            // Result 6 means the candidate row's status blocks unassigning. Its
                            // date is reported, and break leaves the whole switch, so the
                            // future-row checks below are skipped.
                            CanUnassignOutput = 6;
                            UnassignDateOutput = tmpEffectiveDate;
                            break;
                        }
                        // Future act, trf
                        sb.Clear();
                        // TOP 1 combined with ORDER BY effectivedate DESC returns the latest
                        // Updated "trf" or "act" row dated after EffectiveDate, not the nearest
                        // one.
                        sb.Append("SELECT TOP 1 dbo.F_Droptime(effectiveDate) AS effectiveDate  ");
                        sb.Append("FROM workgroupHistoryMember WITH (NOLOCK)  ");
                        sb.Append("WHERE resourceid =@ResourceId AND Updated=0x1 AND WorkgroupHistoryMemberType IN ('trf','act') AND dbo.F_Droptime(EffectiveDate) > dbo.F_Droptime(@EffectiveDate)  ");
                        sb.Append("ORDER BY effectivedate DESC ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, EffectiveDate);
                        dr2 = new CPSafeDataReader(database.ExecuteReader(cmd));

                        if (dr2.Read())
                        {
                            // Result 4 means a later transfer or activation exists. Its
                            // time-stripped date becomes UnassignDateOutput.
                            CanUnassignOutput = 4;
                            UnassignDateOutput = dr2.GetSmartDate("effectiveDate");
                            break;
                        }

                        //Verify if current status is act or trf
                        var outStatus = ResourceCommand.GetLatestWorkgroupMemberStatus(ResourceId, EffectiveDate);
                        // GetLatestWorkgroupMemberStatus returns a status code in OutputField and
                        // a date in OutputDate. Equals is case-sensitive, so only exactly "ACT" or
                        // "TRF" leads to the date check.
                        if (outStatus.OutputField.Equals("ACT") || outStatus.OutputField.Equals("TRF"))
                        {
                            // Result 10 fires when that status is dated after today and
                            // EffectiveDate falls on or before it. For example, an ACT dated next
                            // week with an EffectiveDate of tomorrow gives 10, while an
                            // EffectiveDate after next week passes.
                            if ((outStatus.OutputDate.Date > DateTime.Now.Date) && (EffectiveDate.Date <= outStatus.OutputDate.Date))
                            {
                                CanUnassignOutput = 10;
                                UnassignDateOutput = new SmartDate();
                                break;
                            }
                        }
                    }
                    else
                    {
                        // In this branch no history row is dated on or before EffectiveDate. The
                        // query only asks whether the resource has any history row at all; it
                        // reads no value from it.
                        sb.Clear();
                        sb.Append("SELECT TOP 1 Updated ");
                        sb.Append("FROM WorkgroupHistoryMember WITH (NOLOCK) ");
                        sb.Append("WHERE ResourceId = @ResourceId ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        dr2 = new CPSafeDataReader(database.ExecuteReader(cmd));

                        if (dr2.Read())
                        {
                            // Any history row here means all of the resource's history lies after
                            // EffectiveDate, so the result is 10 with an empty date. A resource
                            // with no history at all keeps CanUnassignOutput at 0.
                            CanUnassignOutput = 10;
                            UnassignDateOutput = new SmartDate();
                            break;
                        }
                    }
                    // Reaching this break means no check assigned a code, so CanUnassignOutput
                    // stays 0, which is CanUnassign.
                    break;
                #endregion CheckIFCanUnassign

                #region ReplaceEngagementTimeApprover

                case "ReplaceEngagementTimeApprover":
                    // The first UPDATE moves engagements from ResourceId to EngTimeApp unless
                    // EngTimeApp is already the alternate. Rows with a NULL alternate satisfy
                    // neither this comparison nor the one in the second statement, so neither
                    // statement changes them.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    timeapproverid = @EngTimeApp ");
                    sb.Append("WHERE  timeapproverid = @ResourceId ");
                    sb.Append("       AND alttimeapproverid <> @EngTimeApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngTimeApp", DbType.Guid, EngTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    // The second UPDATE handles the complementary rows, where the alternate
                    // already is EngTimeApp, and gives them EngAltTimeApp instead. Example:
                    // primary R and alternate X, replacing R with X and fallback Y, ends as
                    // primary Y and alternate X.
                    sb.Clear();
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    timeapproverid = @EngAltTimeApp ");
                    sb.Append("WHERE  timeapproverid = @ResourceId ");
                    sb.Append("       AND alttimeapproverid = @EngTimeApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngAltTimeApp", DbType.Guid, EngAltTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@EngTimeApp", DbType.Guid, EngTimeApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion ReplaceEngagementTimeApprover

                #region ReplaceEngagementAltTimeApprover

                case "ReplaceEngagementAltTimeApprover":
                    // These are the same two complementary statements with the columns swapped.
                    // EngTimeApp becomes the alternate unless it is already the primary, where
                    // EngAltTimeApp is used.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    alttimeapproverid = @EngTimeApp ");
                    sb.Append("WHERE  alttimeapproverid = @ResourceId ");
                    sb.Append("       AND timeapproverid <> @EngTimeApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngTimeApp", DbType.Guid, EngTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    alttimeapproverid = @EngAltTimeApp ");
                    sb.Append("WHERE  alttimeapproverid = @ResourceId ");
                    sb.Append("       AND timeapproverid = @EngTimeApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngAltTimeApp", DbType.Guid, EngAltTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@EngTimeApp", DbType.Guid, EngTimeApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion ReplaceEngagementAltTimeApprover

                #region ReplaceProjectTimeApprover

                case "ReplaceProjectTimeApprover":
                    // This is the project version of the primary/fallback split. The
                    // secondlevelapproval = 1 condition in both statements leaves projects without
                    // second-level approval untouched.
                    sb.Append("UPDATE project ");
                    sb.Append("SET    secondlevelapprovalid = @PrjTimeApp ");
                    sb.Append("WHERE  secondlevelapprovalid = @ResourceId ");
                    sb.Append("       AND altsecondlevelapprovalid <> @PrjTimeApp ");
                    sb.Append("       AND secondlevelapproval = 1 ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@PrjTimeApp", DbType.Guid, PrjTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    sb.Append("UPDATE project ");
                    sb.Append("SET    secondlevelapprovalid = @PrjAltTimeApp ");
                    sb.Append("WHERE  secondlevelapprovalid = @ResourceId ");
                    sb.Append("       AND altsecondlevelapprovalid = @PrjTimeApp ");
                    sb.Append("       AND secondlevelapproval = 1 ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@PrjAltTimeApp", DbType.Guid, PrjAltTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@PrjTimeApp", DbType.Guid, PrjTimeApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion ReplaceProjectTimeApprover

                #region ReplaceprojectAltTimeApprover

                case "ReplaceProjectAltTimeApprover":
                    // The alternate second-level column gets PrjTimeApp unless PrjTimeApp is
                    // already the primary, in which case PrjAltTimeApp is written. Only projects
                    // with secondlevelapproval = 1 are touched.
                    sb.Append("UPDATE project ");
                    sb.Append("SET    altsecondlevelapprovalid = @PrjTimeApp ");
                    sb.Append("WHERE  altsecondlevelapprovalid = @ResourceId ");
                    sb.Append("       AND secondlevelapprovalid <> @PrjTimeApp ");
                    sb.Append("       AND secondlevelapproval = 1 ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@PrjTimeApp", DbType.Guid, PrjTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    sb.Append("UPDATE project ");
                    sb.Append("SET    altsecondlevelapprovalid = @PrjAltTimeApp ");
                    sb.Append("WHERE  altsecondlevelapprovalid = @ResourceId ");
                    sb.Append("       AND secondlevelapprovalid = @PrjTimeApp ");
                    sb.Append("       AND secondlevelapproval = 1 ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@PrjAltTimeApp", DbType.Guid, PrjAltTimeApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@PrjTimeApp", DbType.Guid, PrjTimeApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion ReplaceprojectAltTimeApprover

                #region ReplaceEngagementExpenseApprover

                case "ReplaceEngagementExpenseApprover":
                    // The primary expense approver column is expenseapproverid and its partner is
                    // altexpenseapprover. Rows are split on whether the partner already equals
                    // EngExpApp, as in the time approver case.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    expenseapproverid = @EngExpApp ");
                    sb.Append("WHERE  expenseapproverid = @ResourceId ");
                    sb.Append("       AND altexpenseapprover <> @EngExpApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngExpApp", DbType.Guid, EngExpApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    expenseapproverid = @EngAltExpApp ");
                    sb.Append("WHERE  expenseapproverid = @ResourceId ");
                    sb.Append("       AND altexpenseapprover = @EngExpApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngAltExpApp", DbType.Guid, EngAltExpApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@EngExpApp", DbType.Guid, EngExpApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion ReplaceEngagementExpenseApprover

                #region ReplaceEngagementAltExpenseApprover

                case "ReplaceEngagementAltExpenseApprover":
                    // The alternate expense column takes EngExpApp unless EngExpApp is already the
                    // primary expense approver; those rows get EngAltExpApp instead.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    altexpenseapprover = @EngExpApp ");
                    sb.Append("WHERE  altexpenseapprover = @ResourceId ");
                    sb.Append("       AND expenseapproverid <> @EngExpApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngExpApp", DbType.Guid, EngExpApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    altexpenseapprover = @EngAltExpApp ");
                    sb.Append("WHERE  altexpenseapprover = @ResourceId ");
                    sb.Append("       AND expenseapproverid = @EngExpApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@EngAltExpApp", DbType.Guid, EngAltExpApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@EngExpApp", DbType.Guid, EngExpApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion ReplaceEngagementAltExpenseApprover

                #region UndoDelegateTimeApprover

                case "UndoDelegateTimeApprover":
                    // The whole effect lives in the stored procedure. The only input is
                    // ResourceId, passed as @myid.
                    cmd = CPUtilities.GetStoredProcCommand(database, "UndoDelegateTimeApprover");
                    database.AddInParameter(cmd, "@myid", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UndoDelegateTimeApprover

                #region UndoDelegateExpenseApprover

                case "UndoDelegateExpenseApprover":
                    cmd = CPUtilities.GetStoredProcCommand(database, "UndoDelegateExpenseApprover");
                    database.AddInParameter(cmd, "@myid", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UndoDelegateExpenseApprover

                #region CheckIfTimeApprovalIsDelegated

                // TimeApprovalDelegated is reset to false first, so it reads false when there is
                // no resourceapproval row or no delegate.
                case "CheckIfTimeApprovalIsDelegated":
                    TimeApprovalDelegated = false;
                    sb.Append("SELECT MyTimeDelegateId, MyAltTimeDelegateId ");
                    sb.Append("FROM   resourceapproval ");
                    sb.Append("WHERE  resourceid = @ResTimeApp");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResTimeApp", DbType.Guid, ResTimeApp);
                    dr = new CPSafeDataReader(database.ExecuteReader(cmd));

                    if (dr.Read())
                    {
                        // Only the first row is read. Both a NULL and an empty delegate id count
                        // as not delegated and leave MyTimeDelegateId unchanged.
                        Guid? ogGuid = dr.GetNullableGuid("MyTimeDelegateId");

                        if (ogGuid != null && ogGuid.Value != Guid.Empty)
                        {
                            TimeApprovalDelegated = true;
                            MyTimeDelegateId = ogGuid.Value;
                        }
                    }
                    break;

                #endregion CheckIfTimeApprovalIsDelegated

                #region CheckIfExpenseApprovalIsDelegated

                case "CheckIfExpenseApprovalIsDelegated":
                    TimeApprovalDelegated = false;
                    sb.Append("SELECT MyExpenseDelegateId,MyAltExpenseDelegateId ");
                    sb.Append("FROM   resourceapproval ");
                    sb.Append("WHERE  resourceid = @ResExpApp");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResExpApp", DbType.Guid, ResExpApp);
                    dr = new CPSafeDataReader(database.ExecuteReader(cmd));

                    // On a match only ExpenseApprovalDelegated and MyExpenseDelegateId are set.
                    // Without a row or delegate, ExpenseApprovalDelegated keeps false from the new
                    // instance.
                    if (dr.Read())
                    {
                        Guid? ogGuid = dr.GetNullableGuid("MyExpenseDelegateId");

                        if (ogGuid != null && ogGuid.Value != Guid.Empty)
                        {
                            ExpenseApprovalDelegated = true;
                            MyExpenseDelegateId = ogGuid.Value;
                        }
                    }
                    break;

                #endregion CheckIfExpenseApprovalIsDelegated

                #region GetResourceListForTimeApprover
                case "GetResourceListForTimeApprover":
                    // The query selects the non-deleted resources whose time approver is
                    // ResourceId. The inner join to resources supplies the deleted flag.
                    sb.Append("SELECT ra.resourceid ");
                    sb.Append("FROM   resourceapproval ra ");
                    sb.Append("       INNER JOIN resources r ");
                    sb.Append("         ON ra.resourceid = r.resourceid ");
                    sb.Append("WHERE  ra.timeapproverid = @ResourceId ");

                    // ISNULL puts resources with no delegate into the non-alternate list. Example:
                    // A has no delegate and B's delegate is ResTimeApp; IsAlt false returns A, and
                    // IsAlt true returns B.
                    if (IsAlt)
                        sb.Append("       AND Isnull(ra.delegatetimeapproverid, @gNullId) = @ResTimeApp ");
                    else
                        sb.Append("       AND Isnull(ra.delegatetimeapproverid, @gNullId) <> @ResTimeApp ");

                    sb.Append("       AND r.deleted = 0 ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@gNullId", DbType.Guid, nullGuid);
                    database.AddInParameter(cmd, "@ResTimeApp", DbType.Guid, ResTimeApp);
                    dr = new CPSafeDataReader(database.ExecuteReader(cmd));
                    // A new list is assigned before reading, so a caller always gets a list after
                    // this case, even when the query returns no rows.
                    ResourcesIdList = new List<Guid>();

                    while (dr.Read())
                    {
                        ResourcesIdList.Add(dr.GetGuid("ResourceId"));
                    }
                    break;

                #endregion GetResourceListForTimeApprover

                #region GetResourceListForExpenseApprover
                case "GetResourceListForExpenseApprover":
                    // This is the same query for expense approval: it returns resources whose
                    // ExpenseApproverId is ResourceId, split on DelegateExpenseApproverId.
                    sb.Append("SELECT ra.resourceid ");
                    sb.Append("FROM   resourceapproval ra ");
                    sb.Append("       INNER JOIN resources r ");
                    sb.Append("         ON ra.resourceid = r.resourceid ");
                    sb.Append("WHERE  ra.ExpenseApproverId = @ResourceId ");

                    if (IsAlt)
                        sb.Append("       AND Isnull(ra.DelegateExpenseApproverId, @gNullId) = @ResExpApp ");
                    else
                        sb.Append("       AND Isnull(ra.DelegateExpenseApproverId, @gNullId) <> @ResExpApp ");

                    sb.Append("       AND r.deleted = 0 ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@gNullId", DbType.Guid, nullGuid);
                    database.AddInParameter(cmd, "@ResExpApp", DbType.Guid, ResExpApp);
                    dr = new CPSafeDataReader(database.ExecuteReader(cmd));
                    // As in the time version, the list is assigned even when no rows come back.
                    ResourcesIdList = new List<Guid>();
                    while (dr.Read())
                    {
                        ResourcesIdList.Add(dr.GetGuid("ResourceId"));
                    }

                    break;

                #endregion GetResourceListForExpenseApprover

                #region GetHistoryIdByEffectiveDate

                case "GetHistoryIdByEffectiveDate":
                    // The query looks up a ManagerChanges row for the resource on the given day.
                    // Its approver column must be NULL or anything other than ignoreId.
                    sb.Append("SELECT historyid ");
                    sb.Append("FROM   managerchanges ");
                    sb.Append("WHERE  resourceid = @ResourceId ");
                    sb.Append("       AND dbo.F_droptime(effectivedate) = @EffectiveDate ");
                    // ApproverType cannot be a parameter because it names a column, so it is
                    // spliced into the text through QuoteColumnName.
                    sb.Append("       AND (" + QuoteColumnName(ApproverType) + " IS NULL ");
                    sb.Append("             OR " + QuoteColumnName(ApproverType) + " <> @sIgnoreId) ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    // SmartDate.DBValue sends an empty date as DBNull. An equality test against
                    // NULL matches no row, so HistoryId is then left unset.
                    database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, EffectiveDate.DBValue);
                    database.AddInParameter(cmd, "@sIgnoreId", DbType.Guid, ignoreId);
                    dr = new CPSafeDataReader(database.ExecuteReader(cmd));

                    // Only the first row's historyid is kept. The query has no ORDER BY, so if
                    // several rows match, which one is read is not defined.
                    if (dr.Read())
                    {
                        this.HistoryId = dr.GetGuid("historyid");
                    }
                    break;

                #endregion GetHistoryIdByEffectiveDate

                #region SaveEffectiveDate
                case "SaveEffectiveDate":
                    // The column comes from ApproverType through QuoteColumnName, and the new
                    // value goes in as a parameter. If no row has HistoryId, nothing changes.
                    sb.Append("Update ManagerChanges Set " + QuoteColumnName(ApproverType) + " = @ApproverId Where HistoryId = @HistoryId");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ApproverId", DbType.Guid, ApproverId);
                    database.AddInParameter(cmd, "@HistoryId", DbType.Guid, HistoryId);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion SaveEffectiveDate

                #region UpdateResourceApprovalTimeApprover
                case "UpdateResourceApprovalTimeApprover":
                    // A future EffectiveDate ends the command here with no update.
                    if (EffectiveDate > DateTime.Today)
                        return;

                    // Both branches split the rows whose TimeApproverId is ResourceId into two
                    // complementary groups. The delegated branch also stamps MyTimeDelegateId and
                    // the delegated flag on every moved row.
                    if (TimeApprovalDelegated)
                    {
                        // Rows not delegated to ResTimeApp and not belonging to ResTimeApp itself
                        // move to ResTimeApp. Example: A, B and N are approved by R; replacing R
                        // with N and fallback Y sends A and B to N.
                        sb.Append("Update ResourceApproval set TimeApproverId = @ResTimeApp, delegatetimeapproverid=@MyTimeDelegateId, timeapprovaldelegated = 1  ");
                        sb.Append("where TimeApproverId = @ResourceId and isNull(DelegateTimeApproverId,@NullId)  <> @ResTimeApp  and ResourceId <> @ResTimeApp  ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResTimeApp", DbType.Guid, ResTimeApp);
                        database.AddInParameter(cmd, "@MyTimeDelegateId", DbType.Guid, MyTimeDelegateId);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.ExecuteNonQuery(cmd);

                        sb.Clear();
                        // The rest move to ResAltTimeApp: rows already delegated to ResTimeApp,
                        // and ResTimeApp's own row, so no resource ends up approving itself. In
                        // the example, N's own row goes to Y.
                        sb.Append("Update ResourceApproval set TimeApproverId = @ResAltTimeApp, delegatetimeapproverid=@MyTimeDelegateId, timeapprovaldelegated = 1  ");
                        sb.Append("where TimeApproverId = @ResourceId and (isNull(DelegateTimeApproverId,@NullId) = @ResTimeApp  or ResourceId = @ResTimeApp) ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResAltTimeApp", DbType.Guid, ResAltTimeApp);
                        database.AddInParameter(cmd, "@MyTimeDelegateId", DbType.Guid, MyTimeDelegateId);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.AddInParameter(cmd, "@ResTimeApp", DbType.Guid, ResTimeApp);
                        database.ExecuteNonQuery(cmd);
                    }
                    else
                    {
                        // These are the same two groups without delegation, so only TimeApproverId
                        // changes and the delegate columns keep their values.
                        sb.Append("Update ResourceApproval set TimeApproverId = @ResTimeApp  ");
                        sb.Append("where TimeApproverId = @ResourceId and isNull(DelegateTimeApproverId,@NullId)  <> @ResTimeApp  and ResourceId <> @ResTimeApp  ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResTimeApp", DbType.Guid, ResTimeApp);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.ExecuteNonQuery(cmd);

                        sb.Clear();
                        sb.Append("Update ResourceApproval set TimeApproverId = @ResAltTimeApp  ");
                        sb.Append("where TimeApproverId = @ResourceId and (isNull(DelegateTimeApproverId,@NullId) = @ResTimeApp  or ResourceId = @ResTimeApp) ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResAltTimeApp", DbType.Guid, ResAltTimeApp);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.AddInParameter(cmd, "@ResTimeApp", DbType.Guid, ResTimeApp);
                        database.ExecuteNonQuery(cmd);
                    }
                    break;

                #endregion UpdateResourceApprovalTimeApprover

                #region UpdateResourceApprovalExpenseApprover

                case "UpdateResourceApprovalExpenseApprover":
                    // This is the same date rule as for time approval: a future EffectiveDate
                    // returns at once.
                    if (EffectiveDate > DateTime.Today)
                        return;

                    if (ExpenseApprovalDelegated)
                    {
                        // The expense rows are split the same way. The delegated branch also
                        // writes MyExpenseDelegateId and sets expenseapprovaldelegated on every
                        // moved row.
                        sb.Append("Update ResourceApproval set ExpenseApproverId = @ResExpApp, delegateexpenseapproverid=@MyExpenseDelegateId, expenseapprovaldelegated = 1  ");
                        sb.Append("where ExpenseApproverId = @ResourceId and isNull(DelegateExpenseApproverId,@NullId) <> @ResExpApp and ResourceId <> @ResExpApp   ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResExpApp", DbType.Guid, ResExpApp);
                        database.AddInParameter(cmd, "@MyExpenseDelegateId", DbType.Guid, MyExpenseDelegateId);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.ExecuteNonQuery(cmd);

                        sb.Clear();
                        sb.Append("Update ResourceApproval set ExpenseApproverId = @ResAltExpApp, delegateexpenseapproverid=@MyExpenseDelegateId, expenseapprovaldelegated = 1  ");
                        sb.Append("where ExpenseApproverId = @ResourceId and (isNull(DelegateExpenseApproverId,@NullId) = @ResExpApp or ResourceId = @ResExpApp) ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResAltExpApp", DbType.Guid, ResAltExpApp);
                        database.AddInParameter(cmd, "@MyExpenseDelegateId", DbType.Guid, MyExpenseDelegateId);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.AddInParameter(cmd, "@ResExpApp", DbType.Guid, ResExpApp);
                        database.ExecuteNonQuery(cmd);
                    }
                    else
                    {
                        // Without delegation only ExpenseApproverId changes, to ResExpApp or, for
                        // rows delegated to or owned by ResExpApp, to ResAltExpApp.
                        sb.Append("Update ResourceApproval set ExpenseApproverId = @ResExpApp  ");
                        sb.Append("where ExpenseApproverId = @ResourceId and isNull(DelegateExpenseApproverId,@NullId) <> @ResExpApp and ResourceId <> @ResExpApp   ");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResExpApp", DbType.Guid, ResExpApp);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.ExecuteNonQuery(cmd);

                        sb.Clear();
                        sb.Append("Update ResourceApproval set ExpenseApproverId = @ResAltExpApp ");
                        sb.Append("where ExpenseApproverId = @ResourceId and (isNull(DelegateExpenseApproverId,@NullId) = @ResExpApp or ResourceId = @ResExpApp)");
                        cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                        database.AddInParameter(cmd, "@ResAltExpApp", DbType.Guid, ResAltExpApp);
                        database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                        database.AddInParameter(cmd, "@NullId", DbType.Guid, nullGuid);
                        database.AddInParameter(cmd, "@ResExpApp", DbType.Guid, ResExpApp);
                        database.ExecuteNonQuery(cmd);
                    }
                    break;

                #endregion UpdateResourceApprovalExpenseApprover

                #region UpdateEngagementBillingManager

                case "UpdateEngagementBillingManager":
                    // The statement joins EngagementWorkFlow on billing office and status, and
                    // filters on Billable=1. Rows whose second-level approver is not ResInvApp get
                    // ResInvApp as billing manager.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    billingmanagerid = @ResInvApp ");
                    sb.Append("From Engagement E ");
                    sb.Append("INNER JOIN EngagementWorkFlow EWF  ON  E.BillingOfficeID=EWF.BillingOfficeID AND E.EngagementStatus=EWF.EngagementStatusCode ");
                    sb.Append("WHERE  billingmanagerid = @ResourceId  ");
                    sb.Append("       AND EWF.Billable=1 AND secondlevelapprover <> @ResInvApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResInvApp", DbType.Guid, ResInvApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    // Rows where ResInvApp is already the second-level approver get ResAltInvApp
                    // as billing manager instead.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    billingmanagerid = @ResAltInvApp ");
                    sb.Append("From Engagement E ");
                    sb.Append("INNER JOIN EngagementWorkFlow EWF  ON  E.BillingOfficeID=EWF.BillingOfficeID AND E.EngagementStatus=EWF.EngagementStatusCode ");
                    sb.Append("WHERE  billingmanagerid = @ResourceId  ");
                    sb.Append("       AND EWF.Billable=1 AND secondlevelapprover = @ResInvApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResAltInvApp", DbType.Guid, ResAltInvApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@ResInvApp", DbType.Guid, ResInvApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UpdateEngagementBillingManager

                #region UpdateEngagementSecondLevelApprover

                case "UpdateEngagementSecondLevelApprover":
                    // The second-level approver moves to ResSecLevApp unless ResSecLevApp is
                    // already the billing manager. Those engagements get ResAltSecLevApp in the
                    // second statement.
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    secondlevelapprover = @ResSecLevApp ");
                    sb.Append("WHERE  secondlevelapprover = @ResourceId ");
                    sb.Append("       AND billingmanagerid <> @ResSecLevApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResSecLevApp", DbType.Guid, ResSecLevApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);

                    sb.Clear();
                    sb.Append("UPDATE engagement ");
                    sb.Append("SET    secondlevelapprover = @ResAltSecLevApp ");
                    sb.Append("WHERE  secondlevelapprover = @ResourceId ");
                    sb.Append("       AND billingmanagerid = @ResSecLevApp ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ResSecLevApp", DbType.Guid, ResSecLevApp);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@ResAltSecLevApp", DbType.Guid, ResAltSecLevApp);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UpdateEngagementSecondLevelApprover

                #region UpdateOpportunitySalesRep

                case "UpdateOpportunitySalesRep":
                    // All four outcome flags must be 0, so only opportunities with no recorded
                    // outcome change sales rep.
                    sb.Append("UPDATE opportunity ");
                    sb.Append("SET    salesrepid = @SalesRepId ");
                    sb.Append("WHERE  salesrepid = @ResourceId");
                    sb.Append("    and (OutcomeWon = 0 and OutcomeLost = 0 and OutcomeNoDecision = 0 and OutcomeOther = 0)");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@SalesRepId", DbType.Guid, SalesRepId);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UpdateOpportunitySalesRep

                #region UpdateHelpDeskManager

                case "UpdateHelpDeskManager":
                    // The update has no condition beyond the current manager, so every helpdesk
                    // row naming ResourceId is changed.
                    sb.Append("UPDATE helpdesk ");
                    sb.Append("SET    helpdeskmgr = @HelpDeskMgrId ");
                    sb.Append("WHERE  helpdeskmgr = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@HelpDeskMgrId", DbType.Guid, HelpDeskMgrId);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UpdateHelpDeskManager

                #region UpdateResourcesReportsTo

                case "UpdateResourcesReportsTo":
                    // The subquery limits the change to resources that have at least one
                    // workgroupmember row with historical = 0.
                    sb.Append("UPDATE resources ");
                    sb.Append("SET    reportsto = @ReportsToId ");
                    sb.Append("WHERE  reportsto = @ResourceId ");
                    sb.Append("       AND resourceid IN (SELECT resourceid ");
                    sb.Append("                          FROM   workgroupmember ");
                    sb.Append("                          WHERE  historical = 0) ");
                    cmd = CPUtilities.GetSqlStringCommand(database, sb.ToString());
                    database.AddInParameter(cmd, "@ReportsToId", DbType.Guid, ReportsToId);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.ExecuteNonQuery(cmd);
                    break;

                #endregion UpdateResourcesReportsTo

                #region AssignedPlanningUnits

                case "AssignedPlanningUnits":
                    // The logged-in user is passed as @UpdatedBy. The caches are cleared only
                    // after the procedure returns, so a failure in the procedure leaves them as
                    // they were.
                    cmd = CPUtilities.GetStoredProcCommand(database, "PND_AssignedPlanningUnits");
                    database.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, WorkgroupId);
                    database.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                    database.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, loggedInUserId);
                    database.ExecuteNonQuery(cmd);
                    // This clears the whole Workgroup region, then removes the one ResInfo entry
                    // whose key is CacheKeys.ResInfo followed by ResourceId.
                    CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.Workgroup, true);
                    CPCache.MemCache.CacheRemove(string.Format("{0}{1}", CPCache.CacheKeys.ResInfo, ResourceId), CPCache.CacheRegion.ResInfo, true);
                    break;
                    #endregion
            }//switch

            #endregion Switch block
            // The null-conditional calls let cases that never opened a reader or built a command
            // skip disposal. The readers are disposed before the command and the connection.
            dr?.Dispose();
            cmd?.Dispose();
            dr2?.Dispose();
            conn?.Dispose();
        }
    }
}
