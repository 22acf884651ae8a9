/*
 * Saves an edited project and its related data in one SQL transaction. DataPortal_Update first
 * prepares state: it handles split-billing overrides according to the billable flag, stamps the
 * updating user, and for external clients recomputes working days and the day conversion. It then
 * converts planned hours to days and FTE, writes the project row with a single parameterised
 * UPDATE, and runs the child and helper updates in order on the same transaction. The transaction
 * is committed only if every step succeeds, and demand changes are published after the commit. Any
 * exception rolls everything back and is rethrown to the caller.
 */
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices;
using Albezo.CommonServices.Enumerations;
using Albezo.BusinessServices;
using System.Data.SqlClient;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.BusinessServices.Shared;

namespace Albezo.BusinessServices.Project
{
  /// <summary>
  /// Project business object.
  /// </summary>
  [Serializable()]
  public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata
  {

    #region Base overrides

    /// <summary>
    /// Called when manager performs Update.
    /// </summary>
    protected override void DataPortal_Update()
    {
      // Starts false, so a non-billable project never triggers the split-billing table rebuild
      // further down.
      bool isSplitBillingDirty = false;

      // doing this first, before the children are updated.
      if (ReadProperty(BillableProperty))
      {
        //keep a hold of some data that we need to know.
        isSplitBillingDirty = SplitBillOverrides.IsDirty;
      }
      else if (SplitBillOverrides.Count > 0)
      {
        // Non-billable projects keep no split-billing overrides. Clearing the list here, before
        // the children are saved, lets the later child update persist their removal in the same
        // transaction.
        SplitBillOverrides.Clear();
      }

      // Stamps the current user from the global context as the updater. A missing entry makes
      // ToString throw, and a value that is not a GUID string makes the Guid constructor throw.
      // Either way it fails before any connection or transaction is opened, so nothing needs
      // rolling back.
      LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), true));

      // The database wrapper is used both to create the connection and to build the command and
      // its parameters below.
      SqlDatabase myDB = CPUtilities.CreateDatabase();

      // The using block disposes the connection even when the catch rethrows.
      using (SqlConnection conn = ((SqlConnection)myDB.CreateConnection()))
      {
        // The connection must be open before BeginTransaction is called on it.
        conn.Open();

        // Every write in this method, including the child saves and helper calls, is given this
        // transaction, so the whole save commits or rolls back as one unit.
        SqlTransaction trans = conn.BeginTransaction();
        // The try covers the working-day lookup, the UPDATE and all follow-up steps, so a failure
        // in any of them reaches the single rollback.
        try
        {
          // Only external-client projects recompute WorkingDays and ConversionToDay here. For
          // other projects the values already held on the entity are used in the conversion and
          // the UPDATE.
          if (ExternalClient)
          {
            // Looks up the staffing workgroup for the engagement and turns the returned value into
            // a string. That string decides which workgroup's calendar and day conversion are
            // used.
            string workgroup = CheckCommand.GetStaffingWorkgroupForEngagement(new Guid(EngagementId.ToString())).ReturnGuidValue.ToString();

            // An empty workgroup string falls back to Guid.Empty for both lookups. Otherwise the
            // workgroup is parsed back to a Guid, which throws if the string is not a valid GUID.
            if (workgroup.Length == 0)
            {
              // Counts the working days between the planned start and finish and stores the count
              // as an int. Both planned dates must cast to DateTime for this to run.
              this.WorkingDays = Convert.ToInt32(PlanningInDays.GetNumberofWorkingDay(System.Guid.Empty, (DateTime)PlannedStart, (DateTime)PlannedFinish));
              this.ConversionToDay = PlanningInDays.GetConversionToDay(System.Guid.Empty);
            }
            else
            {
              // Same calculation as the fallback branch, but it uses the engagement's own
              // workgroup.
              this.WorkingDays = Convert.ToInt32(PlanningInDays.GetNumberofWorkingDay(new Guid(workgroup), (DateTime)PlannedStart, (DateTime)PlannedFinish));
              this.ConversionToDay = PlanningInDays.GetConversionToDay(new Guid(workgroup));
            }
          }
          // Must run before the parameters below are added, because @PlannedDays and @PlannedFTE
          // read PlanningInDays.dDays and dFTE, which this call fills from the planned hours, the
          // conversion-to-day factor and the working days.
          PlanningInDays.ConvertHoursToDaysFTE(ReadProperty(PndhPlannedUnitProperty), ReadProperty(ConversionToDayProperty), ReadProperty(WorkingDaysProperty));

          // Sets all listed columns of one Project row, chosen by ProjectId. UpdatedOn is set by
          // the server with GETDATE() rather than passed in as a parameter.
          using (DbCommand cmd = CPUtilities.GetSqlStringCommand(myDB,
              "UPDATE Project" + Environment.NewLine +
              "  SET" + Environment.NewLine +
              "      UserDefinedProjectId = @UserDefinedProjectId," + Environment.NewLine +
              "      CoMgrAddNewTask = @CoMgrAddNewTask," + Environment.NewLine +
              "      CPProjectType = @CPProjectType," + Environment.NewLine +
              "      Billable = @Billable," + Environment.NewLine +
              "      PlannedFinish = @PlannedFinish," + Environment.NewLine +
              "      ProjectPriority = @ProjectPriority," + Environment.NewLine +
              "      AltSecondLevelApprovalId = @AltSecondLevelApprovalId," + Environment.NewLine +
              "      AllowTransfer = @AllowTransfer," + Environment.NewLine +
              "      DESCRIPTION = @Description," + Environment.NewLine +
              "      AllowCreateSubProject = @AllowCreateSubProject," + Environment.NewLine +
              "      ProjectValue = @ProjectValue," + Environment.NewLine +
              "      CostCenterId = @CostCenterId," + Environment.NewLine +
              "      PlannedStart = @PlannedStart," + Environment.NewLine +
              "      IncludePlannedInRollup = @IncludePlannedInRollup," + Environment.NewLine +
              "      AllowTaskExpenses = @AllowTaskExpenses," + Environment.NewLine +
              "      AllowSumMgrSaveBaselines = @AllowSumMgrSaveBaselines," + Environment.NewLine +
              "      DisplaymSP_WBS = @DisplaymSP_WBS," + Environment.NewLine +
              "      FirstStatus = @FirstStatus," + Environment.NewLine +
              "      CoMgrDeleteTask = @CoMgrDeleteTask," + Environment.NewLine +
              "      DisplaySubProject = @DisplaySubProject," + Environment.NewLine +
              "      InheritProjectManager = @InheritProjectManager," + Environment.NewLine +
              "      CoMgrAssignSumTask = @CoMgrAssignSumTask," + Environment.NewLine +
              "      Name = @Name," + Environment.NewLine +
              "      ExpenseBudget = @ExpenseBudget," + Environment.NewLine +
              "      SumMgrAddNewTask = @SumMgrAddNewTask," + Environment.NewLine +
              "      AllowCoMgrSaveBaselines = @AllowCoMgrSaveBaselines," + Environment.NewLine +
              "      WorkPerformedFor = @WorkPerformedFor," + Environment.NewLine +
              "      SecondLevelApproval = @SecondLevelApproval," + Environment.NewLine +
              "      LabourBudget = @LabourBudget," + Environment.NewLine +
              "      ProjectType = @ProjectType," + Environment.NewLine +
              "      ProjectContactId = @ProjectContactId," + Environment.NewLine +
              "      BillingContactId = @BillingContactId," + Environment.NewLine +
              "      ProposedPhase = @ProposedPhase," + Environment.NewLine +
              "      SecondLevelApprovalId = @SecondLevelApprovalId," + Environment.NewLine +
              "      SumMgrEditTask = @SumMgrEditTask," + Environment.NewLine +
              "      LCID = @LCID," + Environment.NewLine +
              "      AvailToGuest = @AvailToGuest," + Environment.NewLine +
              "      DisableRequestRestriction = @DisableRequestRestriction," + Environment.NewLine +
              "      OtherExpenseBudget = @OtherExpenseBudget," + Environment.NewLine +
              "      AlternateName = @AlternateName," + Environment.NewLine +
              "      PlannedHours = @PlannedHours," + Environment.NewLine +
              "      SumMgrDeleteTask = @SumMgrDeleteTask," + Environment.NewLine +
              "      Currency = @Currency," + Environment.NewLine +
              "      AllowExpenseOveride = @AllowExpenseOveride," + Environment.NewLine +
              "      StatusFrequency = @StatusFrequency," + Environment.NewLine +
              "      OpportunityId = @OpportunityId," + Environment.NewLine +
              "      ProjectAllocation = @ProjectAllocation," + Environment.NewLine +
              "      AllowSBLWOUppTSK = @AllowSBLWOUppTSK," + Environment.NewLine +
              "      UpdatedOn = GETDATE()," + Environment.NewLine +
              "      UpdatedBy = @Updatedby," + Environment.NewLine +
              "      WorkingDays = @WorkingDays," + Environment.NewLine +
              "      ConversionToDay = @ConversionToDay," + Environment.NewLine +
              "      PlannedDays = @PlannedDays," + Environment.NewLine +
              "      PlannedFTE = @PlannedFTE," + Environment.NewLine +
              "      ProjectStatus = @ProjectStatus," + Environment.NewLine +
              "      CriticalPath = @CriticalPath," + Environment.NewLine +
              "      RestrictTimePlannedDates = @RestrictTimePlannedDates," + Environment.NewLine +
              "      RestrictTimePlannedEfforts = @RestrictTimePlannedEfforts, " + Environment.NewLine +
              "      RestrictTaskPlannedDates = @RestrictTaskPlannedDates, " + Environment.NewLine +
              "      RestrictTaskPlannedEfforts = @RestrictTaskPlannedEfforts, " + Environment.NewLine +
              "      RestrictTaskAssignmentPlannedDates = @RestrictTaskAssignmentPlannedDates, " + Environment.NewLine +
              "      RestrictTaskAssignmentPlannedEfforts = @RestrictTaskAssignmentPlannedEfforts," + Environment.NewLine +
              "      ServiceSchedulerEnabled = @ServiceSchedulerEnabled," + Environment.NewLine +
              "      SyncProjectPlace = @SyncProjectPlace," + Environment.NewLine +
              "      PPWorkspaceId = @PPWorkspaceId," + Environment.NewLine +
              "      PPWorkspaceLink = @PPWorkspaceLink" + Environment.NewLine +
              Environment.NewLine +
              "WHERE ProjectId = @ProjectId;"))
          {
            // The command must use the transaction's connection and the transaction itself.
            // SqlClient refuses to run a command on a connection with a pending local transaction
            // unless the command is enlisted in it.
            cmd.Connection = trans.Connection;
            cmd.Transaction = trans;
            // The key used in the WHERE clause, so exactly this project's row is targeted.
            myDB.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
            myDB.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
            myDB.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
            myDB.AddInParameter(cmd, "@UserDefinedProjectId", DbType.String, ReadProperty(UserDefinedProjectIdProperty));
            myDB.AddInParameter(cmd, "@Billable", DbType.Boolean, ReadProperty(BillableProperty));
            myDB.AddInParameter(cmd, "@AllowExpenseOveride", DbType.Boolean, ReadProperty(AllowExpenseOverideProperty));
            myDB.AddInParameter(cmd, "@ProjectPriority", DbType.Decimal, ReadProperty(ProjectPriorityProperty));
            // Lookup-style properties such as the type and status pass their Id, not the object
            // itself.
            myDB.AddInParameter(cmd, "@ProjectType", DbType.AnsiString, ReadProperty(ProjectTypeProperty).Id);
            myDB.AddInParameter(cmd, "@ProjectStatus", DbType.AnsiString, ReadProperty(ProjectStatusProperty).Id);
            // Date properties pass their DBValue, not the raw property object.
            myDB.AddInParameter(cmd, "@BaselineStart", DbType.DateTime, ReadProperty(BaselineStartProperty).DBValue);
            myDB.AddInParameter(cmd, "@BaselineFinish", DbType.DateTime, ReadProperty(BaselineFinishProperty).DBValue);
            myDB.AddInParameter(cmd, "@BaselineHours", DbType.Decimal, ReadProperty(BaselineHoursProperty));
            myDB.AddInParameter(cmd, "@PlannedStart", DbType.DateTime, ReadProperty(PlannedStartProperty).DBValue);
            myDB.AddInParameter(cmd, "@PlannedFinish", DbType.DateTime, ReadProperty(PlannedFinishProperty).DBValue);
            // PlannedHours is written from the same planned-unit value that was converted to days
            // and FTE above, so the three stored figures agree.
            myDB.AddInParameter(cmd, "@PlannedHours", DbType.Decimal, ReadProperty(PndhPlannedUnitProperty));
            myDB.AddInParameter(cmd, "@ActualStart", DbType.DateTime, ReadProperty(ActualStartProperty).DBValue);
            myDB.AddInParameter(cmd, "@ActualFinish", DbType.DateTime, ReadProperty(ActualFinishProperty).DBValue);
            myDB.AddInParameter(cmd, "@ActualHours", DbType.Decimal, ReadProperty(ActualHoursProperty));
            myDB.AddInParameter(cmd, "@LabourBudget", DbType.Decimal, ReadProperty(LabourBudgetProperty));
            myDB.AddInParameter(cmd, "@ExpenseBudget", DbType.Decimal, ReadProperty(ExpenseBudgetProperty));
            myDB.AddInParameter(cmd, "@OtherExpenseBudget", DbType.Decimal, ReadProperty(OtherExpenseBudgetProperty));
            myDB.AddInParameter(cmd, "@FirstStatus", DbType.DateTime, ReadProperty(FirstStatusProperty).DBValue);
            myDB.AddInParameter(cmd, "@StatusFrequency", DbType.Int16, ReadProperty(StatusFrequencyProperty));
            myDB.AddInParameter(cmd, "@MSP_ProjectID", DbType.Int32, ReadProperty(MSpProjectIdProperty));
            myDB.AddInParameter(cmd, "@SubProjectOrder", DbType.Int32, ReadProperty(SubProjectOrderProperty));
            myDB.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
            // Carries the user that was loaded into UpdatedByProperty at the start of the method.
            myDB.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
            myDB.AddInParameter(cmd, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
            myDB.AddInParameter(cmd, "@AllowTransfer", DbType.Boolean, ReadProperty(AllowTransferProperty));
            myDB.AddInParameter(cmd, "@RRChg", DbType.Boolean, ReadProperty(RRChgProperty));
            myDB.AddInParameter(cmd, "@RRExpChg", DbType.Boolean, ReadProperty(RRExpChgProperty));
            myDB.AddInParameter(cmd, "@RevPrev", DbType.Decimal, ReadProperty(RevPrevProperty));
            myDB.AddInParameter(cmd, "@RevPrevDate", DbType.DateTime, ReadProperty(RevPrevDateProperty).DBValue);
            myDB.AddInParameter(cmd, "@RevTent", DbType.Decimal, ReadProperty(RevTentProperty));
            myDB.AddInParameter(cmd, "@RevRec", DbType.Decimal, ReadProperty(RevRecProperty));
            myDB.AddInParameter(cmd, "@RevRecDate", DbType.DateTime, ReadProperty(RevRecDateProperty).DBValue);
            myDB.AddInParameter(cmd, "@RevAdj", DbType.Decimal, ReadProperty(RevAdjProperty));
            myDB.AddInParameter(cmd, "@SecondLevelApproval", DbType.Boolean, ReadProperty(SecondLevelApprovalProperty));
            // The approver, contact and other reference properties pass their Id, in the same way
            // as the type and status lookups.
            myDB.AddInParameter(cmd, "@SecondLevelApprovalId", DbType.Guid, ReadProperty(SecondLevelApprovalIdProperty).Id);
            myDB.AddInParameter(cmd, "@AltSecondLevelApprovalId", DbType.Guid, ReadProperty(AltSecondLevelApprovalIdProperty).Id);
            myDB.AddInParameter(cmd, "@AlternateName", DbType.String, ReadProperty(AlternateNameProperty));
            myDB.AddInParameter(cmd, "@ProjectContactId", DbType.Guid, ReadProperty(ProjectContactIdProperty).DBValue);
            myDB.AddInParameter(cmd, "@BillingContactId", DbType.Guid, ReadProperty(BillingContactIdProperty).Id);
            // The parameter is spelled @DisplayMSP_WBS while the SQL refers to @DisplaymSP_WBS.
            myDB.AddInParameter(cmd, "@DisplayMSP_WBS", DbType.Boolean, ReadProperty(DisplayMspwbsProperty));
            myDB.AddInParameter(cmd, "@MSP_AttachmentProject", DbType.Binary, ReadProperty(MSpAttachmentProjectProperty));
            myDB.AddInParameter(cmd, "@CPProjectType", DbType.Guid, ReadProperty(CPProjectTypeProperty).DBValue);
            myDB.AddInParameter(cmd, "@ProjectValue", DbType.Decimal, ReadProperty(ProjectValueProperty));
            myDB.AddInParameter(cmd, "@Currency", DbType.AnsiString, ReadProperty(CurrencyProperty));
            myDB.AddInParameter(cmd, "@OBS", DbType.AnsiString, ReadProperty(ObsProperty));
            myDB.AddInParameter(cmd, "@LCID", DbType.Int16, ReadProperty(LcidProperty));
            myDB.AddInParameter(cmd, "@MSP_Offline", DbType.Boolean, ReadProperty(MSpOfflineProperty));
            myDB.AddInParameter(cmd, "@DelegateTimeApproverId", DbType.Guid, ReadProperty(DelegateTimeApproverIdProperty).Id);
            myDB.AddInParameter(cmd, "@DelegateAltTimeApproverId", DbType.Guid, ReadProperty(DelegateAltTimeApproverIdProperty).Id);
            myDB.AddInParameter(cmd, "@TimeApprovalDelegated", DbType.Boolean, ReadProperty(TimeApprovalDelegatedProperty));
            myDB.AddInParameter(cmd, "@AltTimeApproverDelegated", DbType.Boolean, ReadProperty(AltTimeApproverDelegatedProperty));
            myDB.AddInParameter(cmd, "@WorkPerformedFor", DbType.Guid, ReadProperty(WorkPerformedForProperty).Id);
            myDB.AddInParameter(cmd, "@UserMetaTags", DbType.String, ReadProperty(UserMetaTagsProperty));
            myDB.AddInParameter(cmd, "@SystemMetaTags", DbType.String, ReadProperty(SystemMetaTagsProperty));
            myDB.AddInParameter(cmd, "@AvailToGuest", DbType.Boolean, ReadProperty(AvailToGuestProperty));
            myDB.AddInParameter(cmd, "@RevTentExp", DbType.Decimal, ReadProperty(RevTentExpProperty));
            myDB.AddInParameter(cmd, "@RevRecExp", DbType.Decimal, ReadProperty(RevRecExpProperty));
            myDB.AddInParameter(cmd, "@RevAdjTime", DbType.Decimal, ReadProperty(RevAdjTimeProperty));
            myDB.AddInParameter(cmd, "@RevAdjExp", DbType.Decimal, ReadProperty(RevAdjExpProperty));
            myDB.AddInParameter(cmd, "@RollupForecastStart", DbType.DateTime, ReadProperty(RollupForecastStartProperty).DBValue);
            myDB.AddInParameter(cmd, "@RollupForecastFinish", DbType.DateTime, ReadProperty(RollupForecastFinishProperty).DBValue);
            myDB.AddInParameter(cmd, "@RollupRemainingHours", DbType.Decimal, ReadProperty(RollupRemainingHoursProperty));
            // The opportunity reference is passed by Id.
            myDB.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty).Id);
            myDB.AddInParameter(cmd, "@AllowTaskExpenses", DbType.Boolean, ReadProperty(AllowTaskExpensesProperty));
            myDB.AddInParameter(cmd, "@Phase", DbType.Guid, ReadProperty(PhaseProperty).Id);
            myDB.AddInParameter(cmd, "@MSP_UpdateStatus", DbType.Boolean, ReadProperty(MSpUpdateStatusProperty));
            myDB.AddInParameter(cmd, "@RollupLastDate", DbType.DateTime, ReadProperty(RollupLastDateProperty).DBValue);
            myDB.AddInParameter(cmd, "@ProjectAllocation", DbType.Boolean, ReadProperty(ProjectAllocationProperty));
            myDB.AddInParameter(cmd, "@ProposedPhase", DbType.Guid, ReadProperty(ProposedPhaseProperty).Id);
            myDB.AddInParameter(cmd, "@CoMgrAssignSumTask", DbType.Boolean, ReadProperty(CoMgrAssignSumTaskProperty));
            myDB.AddInParameter(cmd, "@CoMgrAddNewTask", DbType.Boolean, ReadProperty(CoMgrAddNewTaskProperty));
            myDB.AddInParameter(cmd, "@CoMgrDeleteTask", DbType.Boolean, ReadProperty(CoMgrDeleteTaskProperty));
            myDB.AddInParameter(cmd, "@SumMgrEditTask", DbType.Boolean, ReadProperty(SumMgrEditTaskProperty));
            myDB.AddInParameter(cmd, "@SumMgrAddNewTask", DbType.Boolean, ReadProperty(SumMgrAddNewTaskProperty));
            myDB.AddInParameter(cmd, "@SumMgrDeleteTask", DbType.Boolean, ReadProperty(SumMgrDeleteTaskProperty));
            myDB.AddInParameter(cmd, "@CostCenterId", DbType.Guid, ReadProperty(CostCenterIdProperty).Id);
            myDB.AddInParameter(cmd, "@AllowCreateSubProject", DbType.Boolean, ReadProperty(AllowCreateSubProjectProperty));
            myDB.AddInParameter(cmd, "@DisplaySubProject", DbType.Boolean, ReadProperty(DisplaySubProjectProperty));
            myDB.AddInParameter(cmd, "@IncludePlannedInRollup", DbType.Boolean, ReadProperty(IncludePlannedInRollupProperty));
            myDB.AddInParameter(cmd, "@InheritProjectManager", DbType.Boolean, ReadProperty(InheritProjectManagerProperty));
            myDB.AddInParameter(cmd, "@MSPNonWorkingDayNotSync", DbType.Boolean, ReadProperty(MSpNonWorkingDayNotSyncProperty));
            myDB.AddInParameter(cmd, "@MSPStartDate", DbType.DateTime, ReadProperty(MSpStartDateProperty).DBValue);
            myDB.AddInParameter(cmd, "@SystemNonWorkingDayChanged", DbType.Boolean, ReadProperty(SystemNonWorkingDayChangedProperty));
            myDB.AddInParameter(cmd, "@DisableRequestRestriction", DbType.Boolean, ReadProperty(DisableRequestRestrictionProperty));
            myDB.AddInParameter(cmd, "@MSPCOMAddinVersion", DbType.AnsiString, ReadProperty(MSpcomAddinVersionProperty));
            // The baseline id is passed straight from the property, with no Id or DBValue
            // accessor.
            myDB.AddInParameter(cmd, "@BaselineID", DbType.Guid, ReadProperty(BaselineIdProperty));
            myDB.AddInParameter(cmd, "@AllowCoMgrSaveBaselines", DbType.Boolean, ReadProperty(AllowCoMgrSaveBaselinesProperty));
            myDB.AddInParameter(cmd, "@AllowSumMgrSaveBaselines", DbType.Boolean, ReadProperty(AllowSumMgrSaveBaselinesProperty));
            // These two values are either the stored ones or the ones just recomputed for an
            // external client.
            myDB.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));
            myDB.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
            // Results of the ConvertHoursToDaysFTE call made before the command was built, not
            // entity properties.
            myDB.AddInParameter(cmd, "@PlannedDays", DbType.Decimal, PlanningInDays.dDays);
            myDB.AddInParameter(cmd, "@PlannedFTE", DbType.Decimal, PlanningInDays.dFTE);
            myDB.AddInParameter(cmd, "@AllowSBLWOUppTSK", DbType.Boolean, ReadProperty(AllowSblwoUppTskProperty));
            myDB.AddInParameter(cmd, "@CriticalPath", DbType.Boolean, ReadProperty(CriticalPathProperty));
            myDB.AddInParameter(cmd, "@RestrictTimePlannedDates", DbType.Boolean, ReadProperty(RestrictTimePlannedDatesProperty));
            myDB.AddInParameter(cmd, "@RestrictTimePlannedEfforts", DbType.Boolean, ReadProperty(RestrictTimePlannedEffortsProperty));
            myDB.AddInParameter(cmd, "@RestrictTaskPlannedDates", DbType.Boolean, ReadProperty(RestrictTaskPlannedDatesProperty));
            myDB.AddInParameter(cmd, "@RestrictTaskPlannedEfforts", DbType.Boolean, ReadProperty(RestrictTaskPlannedEffortsProperty));
            myDB.AddInParameter(cmd, "@RestrictTaskAssignmentPlannedDates", DbType.Boolean, ReadProperty(RestrictTaskAssignmentPlannedDatesProperty));
            myDB.AddInParameter(cmd, "@RestrictTaskAssignmentPlannedEfforts", DbType.Boolean, ReadProperty(RestrictTaskAssignmentPlannedEffortsProperty));
            myDB.AddInParameter(cmd, "@ServiceSchedulerEnabled", DbType.Boolean, ReadProperty(ServiceSchedulerEnabledProperty));
            myDB.AddInParameter(cmd, "@SyncProjectPlace", DbType.Boolean, ReadProperty(SyncProjectPlaceProperty));
            // The workspace id and link are written as plain strings, next to the SyncProjectPlace
            // flag.
            myDB.AddInParameter(cmd, "@PPWorkspaceId", DbType.String, ReadProperty(PPWorkspaceIdProperty));
            myDB.AddInParameter(cmd, "@PPWorkspaceLink", DbType.String, ReadProperty(PPWorkspaceLinkProperty));


            // The affected-row count is not checked, so a ProjectId that matches no row updates
            // nothing and raises no error here.
            cmd.ExecuteNonQuery();
          }

          // Runs after the project row is written, on the same transaction, so it works against
          // the updated project values.
          ProcessTaskAssignmentStatusing(trans);

          // Child objects
          FieldManager.UpdateChildren(trans);

          // The dirty flag was read before FieldManager.UpdateChildren ran, because saving the
          // children can clear their dirty state. Checking SplitBillOverrides.IsDirty at this
          // point could miss the change.
          if (isSplitBillingDirty)
          {
            /* Update aggregation tables related to split billing overrides
             * NOTE: The aggregation tables related to split billing will either be created OR recreated by the stored proc called below.
             *       Aggregation tables will only be created if there is atleast 1 project-ratecode override that allows billing and is active.
             */
            calculatePreInvoicedTables(trans);
          }

          // Called once for each of five codes in turn. The calls differ only in the code string
          // and all share the transaction.
          UpdateProjectEntities(trans, "MAN");
          UpdateProjectEntities(trans, "EDT");
          UpdateProjectEntities(trans, "VEW");
          UpdateProjectEntities(trans, "EXP");
          UpdateProjectEntities(trans, "OBJ");

          // Saves the project team inside the same transaction, after the entity updates above.
          SaveProjectTeam(trans);

          // The false argument is passed as is to the billing-office update.
          UpdateFPBillingOfficeId(trans, false);

          // The project status update runs on every save, after the team and billing office have
          // been written.
          UpdateProjectStatus(trans);

          // The steps from here to SetChildrenStatusNotRquired are each gated by a flag on the
          // entity. Only the flagged ones run, always in this fixed order.
          if (LockedTasks)
          {
            // Runs only when LockedTasks is set.
            LockTasks(trans);
          }

          if (TaskBillableChangedDate)
          {
            // Runs only when TaskBillableChangedDate is set.
            UpdateTaskBillableChangedDate(trans);
          }

          if (UpdateDisplaySubProject)
          {
            // Pushes the DisplaySubProject setting down to sub-projects, and only when
            // UpdateDisplaySubProject is set.
            UpdateDisplaySubProjects(trans);
          }

          if (UpdateIncludePlanned)
          {
            // Pushes the IncludePlanned setting down, and only when UpdateIncludePlanned is set.
            UpdateProjectIncludePlanned(trans);
          }

          if (UpdateAllowSBLWOUppTSK)
          {
            // Pushes the AllowSBLWOUppTSK setting down, and only when UpdateAllowSBLWOUppTSK is
            // set.
            UpdateProjectAllowSBLWOUppTSK(trans);
          }

          if (UpdateInheritManager)
          {
            // Pushes the inherit-manager setting down, and only when UpdateInheritManager is set.
            this.UpdateInheritManagers(trans);
          }
          // Unlike the flagged steps above, this runs on every save, as the last write before the
          // commit.
          SetChildrenStatusNotRquired(trans);

          // Makes the project row, child saves and every helper write permanent together.
          trans.Commit();
          // Runs only after a successful commit, so demand changes are published only for a save
          // that has been stored.
          this.PublishDemandChanges();

        }
        catch (Exception)
        {
          // Undoes the project row update and every child and helper write made so far in this
          // transaction.
          trans.Rollback();
          // A bare throw keeps the original exception and its stack trace for the caller.
          throw;
        }
        // Closes the connection once the save has committed; the using block disposes it in every
        // case.
        conn.Close();
      }
    }


    #endregion //Base overrides


  }
}
