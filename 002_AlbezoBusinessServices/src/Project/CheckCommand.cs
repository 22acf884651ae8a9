/*
 * Answers project-scheduling questions for one project, engagement or resource by running SQL
 * against the database and storing the answers in CSLA-managed properties. Each public static
 * factory fills a fresh command with a CommandType string and the ids it needs, then calls
 * DataPortal_Execute directly, so the query runs in the caller's process. DataPortal_Execute
 * switches on CommandType, runs one inline SQL text, and copies the returned columns into the
 * properties the caller reads afterwards. The properties serve as both inputs and outputs: the ids
 * are set before execution, and the other values only mean something for the CommandType that
 * loaded them.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;
using System.Data;
using System.Data.Common;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Contains business logic associated with checking for flags in ProjectSchedule.
    /// </summary>
    /// <remarks>
    /// Supported CommandTypes: GetProjectInfo, IsSavingInProgress, RollupProject, HasOriginateRequest
    /// </remarks>
    [Serializable]
    public class CheckCommand : CPCommandBase<CheckCommand>
    {

        #region "Factory Members and Methods"

        /// <summary>
        /// Returns true, so each factory below goes on to build and run its command; the
        /// SecurityException branches in the factories depend only on this result.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// Loads the project name, fiscal-period data, work defaults, booking and request settings,
        /// and the manager rights for projectId. The rights are evaluated for the logged-in user
        /// taken from the CSLA global context, not for a ResourceId property, so nothing else needs
        /// setting. If the project is missing or deleted, or lacks a row in any inner-joined table,
        /// the query returns no row and the returned command keeps default values.
        /// </summary>
        public static CheckCommand GetProjectInfo(Guid projectId)
        {
            //Check to see if this user has access to this business logic,
            //if so, then create new instance and assign values, then Execute.
            if (CanExecuteCommand())
            {
                CheckCommand cmd = new CheckCommand { CommandType = "GetProjectInfo", ProjectId = projectId };
                cmd.DataPortal_Execute();
                return cmd;
            }
            else
            {
                throw new System.Security.SecurityException("Not authorized to execute command");
            }
        }

        /// <summary>
        /// Reports the latest background save recorded for this resource on this project. Callers
        /// read BackgroundProcessId, Status, ErrorCount and TempDBSchemaExists from the returned
        /// command. BackgroundProcessId stays Guid.Empty and Status stays 0 when no save has been
        /// recorded.
        /// </summary>
        public static CheckCommand IsSavingInProgress(Guid resourceId, Guid projectId)
        {
            //Check to see if this user has access to this business logic,
            //if so, then create new instance and assign values, then Execute.
            if (CanExecuteCommand())
            {
                CheckCommand cmd = new CheckCommand { CommandType = "IsSavingInProgress", ResourceId = resourceId, ProjectId = projectId };
                cmd.DataPortal_Execute();
                return cmd;
            }
            else
            {
                throw new System.Security.SecurityException("Not authorized to execute command");
            }
        }

        /// <summary>
        /// Returns nothing. The SQL either rolls up the project when tasks or assignments changed
        /// since the last rollup, or recalculates its critical path when flagged, and the command
        /// object is then discarded.
        /// </summary>
        public static void RollupProject(Guid projectId)
        {
            //Check to see if this user has access to this business logic,
            //if so, then create new instance and assign values, then Execute.
            if (CanExecuteCommand())
            {
                CheckCommand cmd = new CheckCommand { CommandType = "RollupProject", ProjectId = projectId };
                cmd.DataPortal_Execute();
            }
            else
            {
                throw new System.Security.SecurityException("Not authorized to execute command");
            }
        }

        /// <summary>
        /// This method determines whether or not the current project has an open request that allows the current resource to originate
        /// </summary>
        /// <summary>
        /// The staffing (associated) workgroup of an engagement, in ReturnGuidValue; null when it has none.
        /// </summary>
        public static CheckCommand GetStaffingWorkgroupForEngagement(Guid engagementId)
        {
            // Only EngagementId is set as input; DataPortal_Execute reads the engagement's
            // AssociatedWorkgroup column into ReturnGuidValue.
            if (CanExecuteCommand())
            {
                CheckCommand cmd = new CheckCommand { CommandType = "GetStaffingWorkgroupForEngagement", EngagementId = engagementId };
                cmd.DataPortal_Execute();
                return cmd;
            }
            else
            {
                throw new System.Security.SecurityException("Not authorized to execute command");
            }
        }

        /// <summary>
        /// Sets Found when a request entity of type P with action C exists for this project and
        /// dbo.F_IsReqAvail reports it available to resourceId. The argument order is projectId
        /// first, then resourceId, the reverse of IsSavingInProgress.
        /// </summary>
        public static CheckCommand HasOriginateRequest(Guid projectId, Guid resourceId)
		{
			if (CanExecuteCommand())
			{
				CheckCommand cmd = new CheckCommand {CommandType = "HasOriginateRequest", ProjectId = projectId , ResourceId = resourceId};
				cmd.DataPortal_Execute();
				return cmd;
			}
			else
			{
				throw new System.Security.SecurityException("Not authorized to execute command");
			}
		}

        #endregion


        #region "Constructors"

        /// <summary>
        /// The factories create instances through this constructor with object initializers,
        /// setting CommandType and the ids before executing.
        /// </summary>
        public CheckCommand()
        {
            //Do not create instances of business logic classes directly, use factory methods above.
        }

        #endregion


        #region "Business Properties"

        /// <summary>
        /// Every property below follows the same pattern: a static PropertyInfo registered with
        /// CSLA, read through ReadProperty and written through LoadProperty, which stores the value
        /// without running business rules or authorization checks. BackgroundProcessId is filled by
        /// IsSavingInProgress from the newest TaskActivation row.
        /// </summary>
        public static readonly PropertyInfo<Guid> BackgroundProcessIdProperty = RegisterProperty<Guid>(c => c.BackgroundProcessId);
        public Guid BackgroundProcessId
        {
            get { return ReadProperty(BackgroundProcessIdProperty); }
            set { LoadProperty(BackgroundProcessIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(c => c.BillingOfficeId);
        public Guid? BillingOfficeId
        {
            get { return ReadProperty(BillingOfficeIdProperty); }
            set { LoadProperty(BillingOfficeIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> CoMgrAddNewTaskProperty = RegisterProperty<bool>(c => c.CoMgrAddNewTask);
        public bool CoMgrAddNewTask
        {
            get { return ReadProperty(CoMgrAddNewTaskProperty); }
            set { LoadProperty(CoMgrAddNewTaskProperty, value); }
        }

        public static readonly PropertyInfo<bool> CoMgrAssignSumTaskProperty = RegisterProperty<bool>(c => c.CoMgrAssignSumTask);
        public bool CoMgrAssignSumTask
        {
            get { return ReadProperty(CoMgrAssignSumTaskProperty); }
            set { LoadProperty(CoMgrAssignSumTaskProperty, value); }
        }

        public static readonly PropertyInfo<bool> CoMgrDeleteTaskProperty = RegisterProperty<bool>(c => c.CoMgrDeleteTask);
        public bool CoMgrDeleteTask
        {
            get { return ReadProperty(CoMgrDeleteTaskProperty); }
            set { LoadProperty(CoMgrDeleteTaskProperty, value); }
        }

        /// <summary>
        /// Selects the branch in DataPortal_Execute. The value must match a case label exactly,
        /// including letter case, because the switch compares strings ordinally.
        /// </summary>
        public static readonly PropertyInfo<string> CommandTypeProperty = RegisterProperty<string>(c => c.CommandType);
        public string CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        public static readonly PropertyInfo<bool> EditAccessProperty = RegisterProperty<bool>(c => c.EditAccess);
        public bool EditAccess
        {
            get { return ReadProperty(EditAccessProperty); }
            set { LoadProperty(EditAccessProperty, value); }
        }

        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
        public Guid EngagementId
        {
            get { return ReadProperty(EngagementIdProperty); }
            set { LoadProperty(EngagementIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> FullEditAccessProperty = RegisterProperty<bool>(c => c.FullEditAccess);
        public bool FullEditAccess
        {
            get { return ReadProperty(FullEditAccessProperty); }
            set { LoadProperty(FullEditAccessProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ManagerIdProperty = RegisterProperty<Guid>(c => c.ManagerId);
        public Guid ManagerId
        {
            get { return ReadProperty(ManagerIdProperty); }
            set { LoadProperty(ManagerIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
        public Guid ProjectId
        {
            get { return ReadProperty(ProjectIdProperty); }
            set { LoadProperty(ProjectIdProperty, value); }
        }

        public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);
        public string ProjectName
        {
            get { return ReadProperty(ProjectNameProperty); }
            set { LoadProperty(ProjectNameProperty, value); }
        }

        /// <summary>
        /// Input for IsSavingInProgress and HasOriginateRequest. IsSavingInProgress overwrites it
        /// with the ResourceId column of the row it finds, which its WHERE clause forces to equal
        /// the input. GetProjectInfo ignores it and uses the logged-in user instead.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
        public Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Status column of the newest TaskActivation row. It is reset to 0 before the
        /// IsSavingInProgress query, so 0 also results when no row was found.
        /// </summary>
        public static readonly PropertyInfo<int> StatusProperty = RegisterProperty<int>(c => c.Status);
        public int Status
        {
            get { return ReadProperty(StatusProperty); }
            set { LoadProperty(StatusProperty, value); }
        }

        public static readonly PropertyInfo<bool> SumMgrAddNewTaskProperty = RegisterProperty<bool>(c => c.SumMgrAddNewTask);
        public bool SumMgrAddNewTask
        {
            get { return ReadProperty(SumMgrAddNewTaskProperty); }
            set { LoadProperty(SumMgrAddNewTaskProperty, value); }
        }

        public static readonly PropertyInfo<bool> SumMgrDeleteTaskProperty = RegisterProperty<bool>(c => c.SumMgrDeleteTask);
        public bool SumMgrDeleteTask
        {
            get { return ReadProperty(SumMgrDeleteTaskProperty); }
            set { LoadProperty(SumMgrDeleteTaskProperty, value); }
        }

        public static readonly PropertyInfo<bool> SumMgrEditTaskProperty = RegisterProperty<bool>(c => c.SumMgrEditTask);
        public bool SumMgrEditTask
        {
            get { return ReadProperty(SumMgrEditTaskProperty); }
            set { LoadProperty(SumMgrEditTaskProperty, value); }
        }

        public static readonly PropertyInfo<bool> TaskManagerProperty = RegisterProperty<bool>(c => c.TaskManager);
        public bool TaskManager
        {
            get { return ReadProperty(TaskManagerProperty); }
            set { LoadProperty(TaskManagerProperty, value); }
        }

        public static readonly PropertyInfo<bool> ViewAccessProperty = RegisterProperty<bool>(c => c.ViewAccess);
        public bool ViewAccess
        {
            get { return ReadProperty(ViewAccessProperty); }
            set { LoadProperty(ViewAccessProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeCategoryProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkCodeCategory);
		public IdentityField<Guid> WorkCodeCategory
		{
			get { return ReadProperty(WorkCodeCategoryProperty); }
			set { LoadProperty(WorkCodeCategoryProperty, value); }
		}

		public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkCode);
		public IdentityField<Guid> WorkCode
		{
			get { return ReadProperty(WorkCodeProperty); }
			set { LoadProperty(WorkCodeProperty, value); }
		}

		public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationGroupProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkLocationGroup);
		public IdentityField<Guid> WorkLocationGroup
		{
			get { return ReadProperty(WorkLocationGroupProperty); }
			set { LoadProperty(WorkLocationGroupProperty, value); }
		}

		public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkLocation);
		public IdentityField<Guid> WorkLocation
		{
			get { return ReadProperty(WorkLocationProperty); }
			set { LoadProperty(WorkLocationProperty, value); }
		}

        /// <summary>
        /// Whole days from today to the start of the current fiscal period, so zero or negative: a
        /// period that began three days ago gives -3. Null when the project has no fiscal billing
        /// office or no non-deleted period covers today.
        /// </summary>
        public static readonly PropertyInfo<int?> FPCurrentDateOffsetProperty = RegisterProperty<int?>(c => c.FPCurrentDateOffset);
        public int? FPCurrentDateOffset
        {
            get { return ReadProperty(FPCurrentDateOffsetProperty); }
            set { LoadProperty(FPCurrentDateOffsetProperty, value); }
        }

        public static readonly PropertyInfo<DateTime?> FPMinDateProperty = RegisterProperty<DateTime?>(c => c.FPMinDate);
        public DateTime? FPMinDate
        {
            get { return ReadProperty(FPMinDateProperty); }
            set { LoadProperty(FPMinDateProperty, value); }
        }

        public static readonly PropertyInfo<DateTime?> FPMaxDateProperty = RegisterProperty<DateTime?>(c => c.FPMaxDate);

        public DateTime? FPMaxDate
        {
            get { return ReadProperty(FPMaxDateProperty); }
            set { LoadProperty(FPMaxDateProperty, value); }
        }

        /// <summary>
        /// Id and display text of the worksheet loading method chosen by GetProjectInfo. The text
        /// has the form code, a dash, then the method's Description.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<int>> LoadingMethodProperty = RegisterProperty<IdentityField<int>>(p => p.LoadingMethod);
        public IdentityField<int> LoadingMethod
        {
            get { return ReadProperty(LoadingMethodProperty); }
            set { LoadProperty(LoadingMethodProperty, value); }
        }

        public static readonly PropertyInfo<bool> ForceFixedFeeSelectionProperty = RegisterProperty<bool>(p => p.ForceFixedFeeSelection);
        public bool ForceFixedFeeSelection
        {
            get { return ReadProperty(ForceFixedFeeSelectionProperty); }
            set { LoadProperty(ForceFixedFeeSelectionProperty, value); }
        }

        public static readonly PropertyInfo<bool> AllowSoftBookingProperty = RegisterProperty<bool>(p => p.AllowSoftBooking);
        public bool AllowSoftBooking
        {
            get { return ReadProperty(AllowSoftBookingProperty); }
            set { LoadProperty(AllowSoftBookingProperty, value); }
        }

		public static readonly PropertyInfo<bool> RestrictTaskAssignmentsProperty = RegisterProperty<bool>(p => p.RestrictTaskAssignments);
		public bool RestrictTaskAssignments
		{
			get { return ReadProperty(RestrictTaskAssignmentsProperty); }
			set { LoadProperty(RestrictTaskAssignmentsProperty, value); }
		}

		public static readonly PropertyInfo<bool> OverrideTaskRestrictionProperty = RegisterProperty<bool>(p => p.OverrideTaskRestriction);
		public bool OverrideTaskRestriction
		{
			get { return ReadProperty(OverrideTaskRestrictionProperty); }
			set { LoadProperty(OverrideTaskRestrictionProperty, value); }
		}

        public static readonly PropertyInfo<bool> AllowPrjResourceRequestProperty = RegisterProperty<bool>(p => p.AllowPrjResourceRequest);
        public bool AllowPrjResourceRequest
        {
            get { return ReadProperty(AllowPrjResourceRequestProperty); }
            set { LoadProperty(AllowPrjResourceRequestProperty, value); }
        }

		public static readonly PropertyInfo<bool> AllowTaskResourceRequestProperty = RegisterProperty<bool>(p => p.AllowTaskResourceRequest);
		public bool AllowTaskResourceRequest
		{
			get { return ReadProperty(AllowTaskResourceRequestProperty); }
			set { LoadProperty(AllowTaskResourceRequestProperty, value); }
		}

		public static readonly PropertyInfo<string> EngagementBillingTypeProperty = RegisterProperty<string>(p => p.EngagementBillingType);
		public string EngagementBillingType
		{
			get { return ReadProperty(EngagementBillingTypeProperty); }
			set { LoadProperty(EngagementBillingTypeProperty, value); }
		}

		public static readonly PropertyInfo<string> ProjectStatusProperty = RegisterProperty<string>(p => p.ProjectStatus);
		public string ProjectStatus
		{
			get { return ReadProperty(ProjectStatusProperty); }
			set { LoadProperty(ProjectStatusProperty, value); }
		}

		public static readonly PropertyInfo<bool> StatusRequiredProperty = RegisterProperty<bool>(p => p.StatusRequired);
		public bool StatusRequired
		{
			get { return ReadProperty(StatusRequiredProperty); }
			set { LoadProperty(StatusRequiredProperty, value); }
		}

		public static readonly PropertyInfo<IdentityField<Guid?>> BillingRoleProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingRole);
		public IdentityField<Guid?> BillingRole
		{
			get { return ReadProperty(BillingRoleProperty); }
			set { LoadProperty(BillingRoleProperty, value); }
		}

        public static readonly PropertyInfo<bool> EnableResourceLevelingProperty = RegisterProperty<bool>(p => p.EnableResourceLeveling);
        public bool EnableResourceLeveling
        {
            get { return ReadProperty(EnableResourceLevelingProperty); }
            set { LoadProperty(EnableResourceLevelingProperty, value); }
        }

        /// <summary>
        /// Number of ErrorLog rows with ErrorType F for the newest background process. It stays 0
        /// when IsSavingInProgress finds no TaskActivation row.
        /// </summary>
        public static readonly PropertyInfo<int> ErrorCountProperty = RegisterProperty<int>(p => p.ErrorCount);
        public int ErrorCount
        {
            get { return ReadProperty(ErrorCountProperty); }
            set { LoadProperty(ErrorCountProperty, value); }
        }

        /// <summary>
        /// True when CPTempDBSchemas holds a schema named from the resource id, an underscore and
        /// the project id.
        /// </summary>
        public static readonly PropertyInfo<bool> TempDBSchemaExistsProperty = RegisterProperty<bool>(p => p.TempDBSchemaExists);
        public bool TempDBSchemaExists
        {
            get { return ReadProperty(TempDBSchemaExistsProperty); }
            set { LoadProperty(TempDBSchemaExistsProperty, value); }
        }

		public static readonly PropertyInfo<bool> AllowCoManagerSaveBaselineProperty = RegisterProperty<bool>(p => p.AllowCoManagerSaveBaseline);
		public bool AllowCoManagerSaveBaseline
		{
			get { return ReadProperty(AllowCoManagerSaveBaselineProperty); }
			set { LoadProperty(AllowCoManagerSaveBaselineProperty, value); }
		}

		public static readonly PropertyInfo<bool> AllowSumManagerSaveBaselineProperty = RegisterProperty<bool>(p => p.AllowSumManagerSaveBaseline);
		public bool AllowSumManagerSaveBaseline
		{
			get { return ReadProperty(AllowSumManagerSaveBaselineProperty); }
			set { LoadProperty(AllowSumManagerSaveBaselineProperty, value); }
		}

		public static readonly PropertyInfo<bool> AllowSaveBaselineOnHigherTaskProperty = RegisterProperty<bool>(p => p.AllowSaveBaselineOnHigherTask);
		public bool AllowSaveBaselineOnHigherTask
		{
			get { return ReadProperty(AllowSaveBaselineOnHigherTaskProperty); }
			set { LoadProperty(AllowSaveBaselineOnHigherTaskProperty, value); }
		}

		public static readonly PropertyInfo<bool> IsSoftbookedCommittedProperty = RegisterProperty<bool>(p => p.IsSoftbookedCommitted);
		public bool IsSoftbookedCommitted
		{
			get { return ReadProperty(IsSoftbookedCommittedProperty); }
			set { LoadProperty(IsSoftbookedCommittedProperty, value); }
		}

		public static readonly PropertyInfo<bool> IsHardbookedCommittedProperty = RegisterProperty<bool>(p => p.IsHardbookedCommitted);
		public bool IsHardbookedCommitted
		{
			get { return ReadProperty(IsHardbookedCommittedProperty); }
			set { LoadProperty(IsHardbookedCommittedProperty, value); }
		}

        public static readonly PropertyInfo<bool> ServiceSchedulerEnabledProperty = RegisterProperty<bool>(p => p.ServiceSchedulerEnabled);
        public bool ServiceSchedulerEnabled
        {
            get { return ReadProperty(ServiceSchedulerEnabledProperty); }
            set { LoadProperty(ServiceSchedulerEnabledProperty, value); }
        }

        public static readonly PropertyInfo<bool> ResourceSuggestionEnabledProperty = RegisterProperty<bool>(c => c.ResourceSuggestionEnabled);
        public bool ResourceSuggestionEnabled
        {
            get { return ReadProperty(ResourceSuggestionEnabledProperty); }
            set { LoadProperty(ResourceSuggestionEnabledProperty, value); }
        }

        public static readonly PropertyInfo<bool> TaskRequestEnabledProperty = RegisterProperty<bool>(p => p.TaskRequestEnabled);
        public bool TaskRequestEnabled
        {
            get { return ReadProperty(TaskRequestEnabledProperty); }
            set { LoadProperty(TaskRequestEnabledProperty, value); }
        }

        /// <summary>
        /// Output of GetStaffingWorkgroupForEngagement. It is null when the engagement row is
        /// missing or its AssociatedWorkgroup is NULL.
        /// </summary>
        public static readonly PropertyInfo<Guid?> ReturnGuidValueProperty = RegisterProperty<Guid?>(c => c.ReturnGuidValue);
        public Guid? ReturnGuidValue
        {
            get { return ReadProperty(ReturnGuidValueProperty); }
            set { LoadProperty(ReturnGuidValueProperty, value); }
        }

        /// <summary>
        /// Output of HasOriginateRequest: true when the query returned at least one row.
        /// </summary>
        public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<bool>(c => c.Found);
        public bool Found
        {
            get { return ReadProperty(FoundProperty); }
            set { LoadProperty(FoundProperty, value); }
        }

        public static readonly PropertyInfo<bool> OpenTaskRestrictionEnabledProperty = RegisterProperty<bool>(p => p.OpenTaskRestrictionEnabled);
        public bool OpenTaskRestrictionEnabled
        {
            get { return ReadProperty(OpenTaskRestrictionEnabledProperty); }
            set { LoadProperty(OpenTaskRestrictionEnabledProperty, value); }
        }

        #endregion

        #region "Command Methods"
        /// <summary>
        /// Runs one branch per call, chosen by CommandType, against a database created by
        /// CPUtilities. Each branch reads its inputs from properties and writes its results back to
        /// properties. Properties a branch does not touch keep whatever values they already had.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            switch (CommandType)
            {
                case "GetProjectInfo":

					// The first query derives the request flags by bitwise AND.
					// @ProjectTeamRequest is 1 only when the billing office restricts task
					// assignments and the engagement allows project resource requests;
					// @TaskRequest works the same way with task requests.
					// @ProjectedResourceRequest is 1 when assignments are restricted, neither
					// request kind is allowed, and the override is off on either side. The team
					// and projected flags exclude each other, since one needs
					// AllowPrjResourceRequest 1 and the other 0. Because of this, the later
					// projected check never overwrites a team result.
					var sql = @"
                    DECLARE @ProjectTeamRequest  BIT , @TaskRequest  BIT , @ProjectedResourceRequest BIT, @ResourceSuggestionEnabled BIT	=0x0, @ServiceSchedulerEnabled	BIT =0x0, @MSP BIT =0x0 , @OpenTask BIT =0x1
					
					SELECT @ProjectTeamRequest =bo.RestrictTaskAssignments & e.AllowPrjResourceRequest, 
					@TaskRequest =bo.RestrictTaskAssignments & e.AllowTaskResourceRequest, 
					@ProjectedResourceRequest = CASE WHEN bo.RestrictTaskAssignments =0x1 AND e.AllowTaskResourceRequest=0x0 AND 
					e.AllowPrjResourceRequest=0x0 AND (e.OverrideTaskRestriction=0x0 OR bo.AllowOverrideTaskRestriction=0x0) THEN 0x1 ELSE 0x0 END, 
					@ServiceSchedulerEnabled =p.ServiceSchedulerEnabled,
					@MSP = ISNULL(MSP_ProjectID,0x0)
					FROM Project p WITH (NOLOCK) 
					INNER JOIN Engagement  e WITH (NOLOCK)  ON e.EngagementId =p.EngagementId
					INNER JOIN BillingOfficeInvoiceDefaults bo WITH (NOLOCK) ON bo.BillingOfficeId=e.BillingOfficeId					
					WHERE p.ProjectId= @ProjectId
                    IF @MSP =0x1 
                        SET @OpenTask =0x0										
					IF @MSP =0x0 AND @ServiceSchedulerEnabled =0x0 
					BEGIN 
						DECLARE @AvaiableWorkGroups TABLE
						(
							WorkgroupId		UNIQUEIDENTIFIER
						)
						INSERT  INTO @AvaiableWorkGroups (WorkgroupId)
						SELECT aw.WorkgroupId FROM  dbo.FT_AccessCheckWorkgroup(@ResourceId, 0x1) aw

						IF @ProjectTeamRequest= 0x1 OR  @TaskRequest = 0x1 OR @ProjectedResourceRequest  = 0x1
							BEGIN 		
                                SET @OpenTask =0x0
								SET @ResourceSuggestionEnabled = ISNULL((SELECT TOP 1 1
								FROM Resources r WITH(NOLOCK)
								INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.Deleted =0x0 AND r.ResourceId = wm.ResourceId AND wm.Historical = 0x0
								INNER JOIN  @AvaiableWorkGroups aw ON wm.WorkgroupId = aw.WorkgroupId
								WHERE r.ExemptFromResRequest = 0x1),0x0)			
								IF @ResourceSuggestionEnabled = 0x0 
								BEGIN 
									IF @ProjectTeamRequest = 0x1 
									BEGIN 
										SET  @ResourceSuggestionEnabled = ISNULL((SELECT TOP 1 1
										FROM  Resources r WITH(NOLOCK)
										INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.Deleted =0x0 AND r.ResourceId = wm.ResourceId AND wm.Historical = 0x0
										INNER JOIN  @AvaiableWorkGroups aw ON wm.WorkgroupId = aw.WorkgroupId
										INNER JOIN ProjectTeam pt WITH(NOLOCK) ON pt.ResourceId = r.ResourceId AND pt.ProjectId = @ProjectId AND pt.Deleted =0x0 AND pt.DemandHours > 0),0x0)										
									END 
									IF @ProjectedResourceRequest = 0x1 
									BEGIN 
										SET  @ResourceSuggestionEnabled = ISNULL((SELECT TOP 1 1
										FROM  Resources r WITH(NOLOCK)
										INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.Deleted =0x0 AND r.ResourceId = wm.ResourceId AND wm.Historical = 0x0
										INNER JOIN  @AvaiableWorkGroups aw ON wm.WorkgroupId = aw.WorkgroupId
										INNER JOIN ProjectedResources pr WITH(NOLOCK) ON pr.ResourceId = r.ResourceId
										INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = @ProjectId AND pr.EngagementId = p.EngagementId),0x0)																								
									END 
								END 	
							END
						ELSE 
							BEGIN 
								SELECT @ResourceSuggestionEnabled =  ISNULL((SELECT TOP 1 1
								FROM Resources r WITH(NOLOCK)
								INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON r.Deleted =0x0 AND r.ResourceId = wm.ResourceId AND wm.Historical = 0x0
								INNER JOIN  @AvaiableWorkGroups aw ON wm.WorkgroupId = aw.WorkgroupId),0x0)							
							END								
					END
                    IF @OpenTask =0x1 
                    BEGIN 
                          SET   @OpenTask =  dbo.F_findresourcefeature(@ResourceId, 'OT')
                          IF  @OpenTask = 0x1 
                          BEGIN                                
                                IF EXISTS (SELECT TOP 1 1 FROM  CPMetadata WITH (NOLOCK) WHERE Entity='Task' AND Field IN ('Open', 'RestrictOpenTasks') AND [Hidden] ='1')
                                 SET @OpenTask =0x0
                          END 
                    END 
                    DECLARE @MTKfeature          BIT=dbo.F_findresourcefeature(@ResourceId, 'MTK'),
                            @FPBillingOfficeId   UNIQUEIDENTIFIER,
                            @Today               DATE=Getdate(),
                            @FPCurrentDateOffset INT,
                            @FPMinDate           DATE,
                            @FPMaxDate           DATE, 
                            @LoadingMethodId     TINYINT,
                            @LoadingMethod       NVARCHAR(255)='',
                            @EnableResourceLeveling BIT

                    SELECT @FPBillingOfficeId = fpbillingofficeid 
                    FROM   projectfiscaloffice WITH (NOLOCK)
                    WHERE  projectid = @ProjectId

                    SELECT @LoadingMethodId = CASE WHEN Charindex('Set_To_One', c.column_default) > 0 THEN 1
                                                WHEN Charindex('Set_To_Zero', c.column_default) > 0 THEN 0
                                                WHEN Charindex('default', c.column_default) > 0 THEN 0
                                                ELSE Replace(Replace(Replace(c.column_default, '(', ''), ')', ''), '''', '')
                                              END
                    FROM   information_schema.columns c
                    WHERE  c.table_name = 'TaskAssignment' AND c.column_name = 'LoadingMethod'

                    IF @FPBillingOfficeId IS NULL
                      BEGIN
                          IF @LoadingMethodId IN (1, 2)
                            SELECT @LoadingMethodId = 4
                          ELSE IF @LoadingMethodId IN (0, 3)
                            SELECT @LoadingMethodId = 3
                          ELSE 
                            SELECT @LoadingMethodId = 4 

                          IF @LoadingMethodId = 3 AND EXISTS(SELECT TOP 1 1 FROM WorkSheetLoadingMethod WITH (NOLOCK) WHERE Deleted = 0x1 AND code = @LoadingMethodId)
                            SELECT @LoadingMethodId = 4
                      END 
                    ELSE 
                      BEGIN
                          SELECT @FPCurrentDateOffset = Datediff(dd, @Today, startdate)
                          FROM   fiscalperiod fp WITH (NOLOCK)
                          WHERE  fp.deleted = 0x0 AND fp.billingofficeid = @FPBillingOfficeId AND @Today BETWEEN fp.startdate AND fp.enddate

                          SELECT @FPMinDate = Min(startdate),
                                 @FPMaxDate = Max(enddate)
                          FROM   fiscalperiod fp WITH (NOLOCK)
                          WHERE  fp.deleted = 0x0 AND fp.billingofficeid = @FPBillingOfficeId

                          IF (@LoadingMethodId NOT IN (0, 1, 2, 3, 4 )) OR EXISTS(SELECT TOP 1 1 FROM WorkSheetLoadingMethod WITH (NOLOCK) WHERE Deleted = 0x1 AND code = @LoadingMethodId)
                            BEGIN
                                SELECT TOP 1 @LoadingMethodId = code
                                FROM   WorkSheetLoadingMethod WITH (NOLOCK)
                                WHERE  Deleted = 0x0
                                ORDER  BY code
                            END 
                      END 

                    SELECT @LoadingMethod = CAST(code AS VARCHAR(2)) + ' - ' + Description
                    FROM   WorkSheetLoadingMethod WITH (NOLOCK)
                    WHERE  code = @LoadingMethodId

                    SELECT	@EnableResourceLeveling = EnableResourceLeveling 
					FROM	ServerSettings WITH (NOLOCK)

                    SELECT p.engagementid,
                           p.fullname,
                           @FPBillingOfficeId   BillingOfficeId,
                           @LoadingMethodId     LoadingMethodId,
                           @LoadingMethod       LoadingMethod,
                           @FPCurrentDateOffset FPCurrentDateOffset,
                           @FPMinDate           FPMinDate,
                           @FPMaxDate           FPMaxDate,
                           m.resourceid         ManagerId,
                           pw.worklocationgroupid,
                           ISNULL(wlg.NAME, '') AS WorkLocationGroup,
                           pw.worklocationid,
                           ISNULL(wl.NAME, '')  AS WorkLocation,
                           pw.workcodecategoryid,
                           ISNULL(wcg.NAME, '') AS WorkCodeCategory,
                           pw.workcodeid,
                           ISNULL(wc.NAME, '')  AS WorkCode,
                           CASE WHEN @MTKfeature = 0x1 THEN ISNULL(tt.editaccess, CAST(0 AS BIT)) ELSE @MTKfeature END FullEditAccess,
                           CASE WHEN @MTKfeature = 0x1 THEN CAST(CASE WHEN co.resourceid IS NULL THEN 0 ELSE 1 END AS BIT) ELSE @MTKfeature END EditAccess,
                           CASE WHEN @MTKfeature = 0x1 THEN p.comgrassignsumtask ELSE @MTKfeature END CoMgrAssignSumTask,
                           CASE WHEN @MTKfeature = 0x1 THEN p.comgraddnewtask ELSE @MTKfeature END CoMgrAddNewTask,
                           CASE WHEN @MTKfeature = 0x1 THEN p.comgrdeletetask ELSE @MTKfeature END CoMgrDeleteTask,
                           CASE WHEN @MTKfeature = 0x1 THEN CAST(CASE WHEN tt2.taskid IS NULL THEN 0 ELSE 1 END AS BIT) ELSE @MTKfeature END TaskManager,
                           CASE WHEN @MTKfeature = 0x1 THEN p.summgraddnewtask ELSE @MTKfeature END SumMgrAddNewTask,
                           CASE WHEN @MTKfeature = 0x1 THEN p.summgredittask ELSE @MTKfeature END SumMgrEditTask,
                           CASE WHEN @MTKfeature = 0x1 THEN p.summgrdeletetask ELSE @MTKfeature END SumMgrDeleteTask,
                           CASE WHEN ISNULL(tt.editaccess, CAST(0 AS BIT)) = 0x1 OR CAST(CASE WHEN co.resourceid IS NULL THEN 0 ELSE 1 END AS BIT) = 0x1
                                   OR CAST(CASE WHEN tt2.taskid IS NULL THEN 0 ELSE 1 END AS BIT) = 0x1
                                   OR CAST(CASE WHEN pa.resourceid IS NULL THEN 0 ELSE 1 END AS BIT) = 0x1 THEN CAST(1 AS BIT)
                             ELSE CAST(0 AS BIT)
                           END ViewAccess,
                           e.ForceFixedFeeSelection,
                           bo.AllowSoftBooking,
						   bo.RestrictTaskAssignments,
						   e.OverrideTaskRestriction,
						   e.AllowPrjResourceRequest,
						   e.AllowTaskResourceRequest,
						   e.BillingType,
						   p.ProjectStatus,
						   CASE WHEN p.ProjectType = 'SR' THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END StatusRequired,
						   e.DefaultBillingRole BillingRoleId,
						   br.[Description] BillingRole,
                           @EnableResourceLeveling EnableResourceLeveling,
                           p.AllowCoMgrSaveBaselines,
                           p.AllowSumMgrSaveBaselines,
                           p.AllowSBLWOUppTSK,
						   sbcs.Committed IsSoftbookedCommitted,
						   hbcs.Committed IsHardbookedCommitted,
                           p.ServiceSchedulerEnabled,
                           @ResourceSuggestionEnabled ResourceSuggestionEnabled, 
                           @TaskRequest   TaskRequestEnabled, 
                           @OpenTask  OpenTaskRestrictionEnabled  
                    FROM   project p WITH (NOLOCK)
                           INNER JOIN managemember m WITH (NOLOCK) ON p.projectid = m.projectid
                           INNER JOIN projectworkdefaults pw WITH (NOLOCK) ON p.projectid = pw.projectid
                           INNER JOIN engagement e WITH (NOLOCK) ON p.engagementid = e.engagementid
                           INNER JOIN billingofficeinvoicedefaults bo WITH (NOLOCK) ON e.billingofficeid = bo.billingofficeid
                           INNER JOIN ScenarioCommittedStatus sbcs WITH (NOLOCK) ON ISNULL(p.ProjectStatus, 'R') = sbcs.StatusCode AND sbcs.Type = 'PRJ' AND sbcs.Softbooked = 0x01
						   INNER JOIN ScenarioCommittedStatus hbcs WITH (NOLOCK) ON ISNULL(p.ProjectStatus, 'R') = hbcs.StatusCode AND hbcs.Type = 'PRJ' AND hbcs.Softbooked = 0x00
                           LEFT OUTER JOIN worklocationgroups wlg WITH (NOLOCK) ON pw.worklocationgroupid = wlg.worklocationgroupid AND wlg.deleted = 0x0
                           LEFT OUTER JOIN worklocations wl WITH (NOLOCK) ON pw.worklocationid = wl.worklocationid AND wl.deleted = 0x0
                           LEFT OUTER JOIN workcodecategories wcg WITH (NOLOCK) ON pw.workcodecategoryid = wcg.workcodecategoryid AND wcg.deleted = 0x0
                           LEFT OUTER JOIN workcodes wc WITH (NOLOCK) ON pw.workcodeid = wc.workcodeid AND wc.deleted = 0x0
						   LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON e.DefaultBillingRole = br.BillingRoleId AND br.deleted = 0x0
                           OUTER apply (SELECT CAST(1 AS BIT) EditAccess
                                        FROM   projectcomanagemember pcm WITH (NOLOCK)
                                        WHERE  pcm.projectid = P.projectid AND pcm.resourceid = @ResourceId AND pcm.editaccess = 1
                                        UNION
                                        SELECT CAST(1 AS BIT) EditAccess
                                        WHERE  m.resourceid = @ResourceId) tt
                           LEFT JOIN comanagemember co WITH (NOLOCK) ON co.projectid = @ProjectId AND co.resourceid = @ResourceId
                           LEFT JOIN projectavailableto pa WITH (NOLOCK) ON pa.projectid = @ProjectId AND pa.resourceid = @ResourceId
                           OUTER apply (SELECT TOP 1 t.taskid
                                        FROM   tasks t WITH (NOLOCK)
                                               INNER JOIN tasks t2 WITH (NOLOCK)
                                                       ON t.projectid = P.ProjectId AND t.wbs + N'.' = LEFT(t2.wbs, Len(t.wbs) + 1) AND t.deleted = 0x0 
                                                          AND t2.projectid = P.ProjectId AND (t2.deleted = t2.draft)
                                        WHERE  EXISTS(SELECT TOP 1 1
                                                      FROM   taskassignment ta WITH (NOLOCK)
                                                      WHERE  t.taskid = ta.taskid AND ta.resourceid = @ResourceId AND ta.deleted = 0x0)) tt2
                    WHERE  p.deleted = 0x0 AND p.projectid = @ProjectId                   
                    ";

					// Within the SQL, when @MSP is 0 and service scheduling is off, the workgroups
					// visible to the user are collected. If any request flag is set, @OpenTask is
					// cleared and suggestions are enabled when a current, non-deleted member of
					// those workgroups is exempt from resource requests. Failing that, for team
					// requests such a member must be on the project team with DemandHours above 0;
					// for projected requests, such a member must appear in ProjectedResources for
					// the engagement. With no request flag set, any current member enables
					// suggestions.
					using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql))
					{
						// The same @ResourceId drives workgroup access, the OT and MTK feature
						// checks, and every per-user join in the SQL.
						db.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, ProjectId);
						// The user id comes from the LoggedInUser entry of the CSLA global context
						// and is parsed with new Guid. A missing entry, or a string that is not a
						// GUID, throws before the query runs.
						db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
						if (dbCommand != null)
						{
							// CPSafeDataReader wraps the raw reader so that columns are read by
							// name; the wrapper is disposed at the end of the block.
							using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
							{ 
								// Only the first row is read. The query inner-joins ManageMember,
								// ProjectWorkDefaults, the billing office defaults and both
								// ScenarioCommittedStatus lookups. A project lacking any of them
								// returns no row, and every output property keeps its default.
								if (dr.Read())
								{

									//Populating Project Scheduling info
									EngagementId = dr.GetGuid("EngagementId");
									// This is the project's fiscal billing office from
									// ProjectFiscalOffice, not the engagement's billing office. It
									// decides how the loading method and the fiscal dates are
									// derived.
									BillingOfficeId = dr.GetGuid("BillingOfficeId");
									// LoadingMethodId is a TINYINT, hence GetByte. The SQL starts
									// from the default of TaskAssignment.LoadingMethod: Set_To_One
									// gives 1, Set_To_Zero or default gives 0, and otherwise
									// parentheses and quotes are stripped, so a default of ((2))
									// yields 2. Without a fiscal office, 1 or 2 become 4, 0 or 3
									// become 3, anything else becomes 4, and 3 falls back to 4 if
									// code 3 is marked deleted. With a fiscal office, a value
									// outside 0 to 4, or a deleted code, is replaced by the lowest
									// non-deleted code.
									LoadingMethod = new IdentityField<int>(dr.GetByte("LoadingMethodId"), dr.GetString("LoadingMethod"));
									// The offset is only computed when a fiscal billing office
									// exists, as are the min and max dates; otherwise these
									// columns are NULL.
									FPCurrentDateOffset = dr.GetNullableInt32("FPCurrentDateOffset");

									// FPMinDate and FPMaxDate span the earliest start and latest
									// end over all non-deleted fiscal periods of that office. The
									// IsDBNull checks leave the properties null when there are
									// none.
									if (!dr.IsDBNull("FPMinDate"))
									{
										FPMinDate = dr.GetDateTime("FPMinDate");
									}

									if (!dr.IsDBNull("FPMaxDate"))
									{
										FPMaxDate = dr.GetDateTime("FPMaxDate");
									}

									ProjectName = dr.GetString("FullName");
									ManagerId = dr.GetGuid("ManagerId");

									//Populating Project Work Defaults
									WorkLocationGroup = dr.GetIdentityField("WorkLocationGroupId", "WorkLocationGroup");
									WorkLocation = dr.GetIdentityField("WorkLocationId", "WorkLocation");
									WorkCodeCategory = dr.GetIdentityField("WorkCodeCategoryId", "WorkCodeCategory");
									WorkCode = dr.GetIdentityField("WorkCodeId", "WorkCode");

									//Populating Rights
									FullEditAccess = Convert.ToBoolean(dr.GetValue("FullEditAccess"));
									// ViewAccess ignores the MTK feature. It is true when the user
									// has the edit access above, is listed in ComanageMember, is
									// assigned under a summary task, or appears in
									// ProjectAvailableTo.
									ViewAccess = Convert.ToBoolean(dr.GetValue("ViewAccess"));

									ForceFixedFeeSelection = Convert.ToBoolean(dr.GetValue("ForceFixedFeeSelection"));
									AllowSoftBooking = Convert.ToBoolean(dr.GetValue("AllowSoftBooking"));
									// These four settings are returned raw from the billing office
									// defaults and the engagement. The SQL has already combined
									// them into TaskRequestEnabled and ResourceSuggestionEnabled;
									// the raw values are still available to callers.
									RestrictTaskAssignments = Convert.ToBoolean(dr.GetValue("RestrictTaskAssignments"));
									OverrideTaskRestriction = Convert.ToBoolean(dr.GetValue("OverrideTaskRestriction"));
									AllowPrjResourceRequest = Convert.ToBoolean(dr.GetValue("AllowPrjResourceRequest"));
									AllowTaskResourceRequest = Convert.ToBoolean(dr.GetValue("AllowTaskResourceRequest"));
									// Baseline permissions come from the project columns
									// AllowCoMgrSaveBaselines, AllowSumMgrSaveBaselines and
									// AllowSBLWOUppTSK, mapped onto differently named properties.
									AllowCoManagerSaveBaseline = Convert.ToBoolean(dr.GetValue("AllowCoMgrSaveBaselines"));
									AllowSumManagerSaveBaseline = Convert.ToBoolean(dr.GetValue("AllowSumMgrSaveBaselines"));
									AllowSaveBaselineOnHigherTask = Convert.ToBoolean(dr.GetValue("AllowSBLWOUppTSK"));

									EngagementBillingType = dr.GetString("BillingType");
									ProjectStatus = dr.GetString("ProjectStatus");
									// StatusRequired is true only when the project's ProjectType
									// is SR.
									StatusRequired = Convert.ToBoolean(dr.GetValue("StatusRequired"));

									// The engagement's default billing role; its description comes
									// from an outer join that excludes deleted roles.
									BillingRole = dr.GetNullableIdentityField("BillingRoleId", "BillingRole");
                                    // EnableResourceLeveling comes from ServerSettings, a
                                    // server-wide value not tied to the project.
                                    EnableResourceLeveling = Convert.ToBoolean(dr.GetValue("EnableResourceLeveling"));
									// Both committed flags look up ScenarioCommittedStatus for
									// type PRJ and the project status, with R used when the status
									// is NULL. The row with Softbooked 1 gives
									// IsSoftbookedCommitted, and the row with Softbooked 0 gives
									// IsHardbookedCommitted.
									IsSoftbookedCommitted = Convert.ToBoolean(dr.GetValue("IsSoftbookedCommitted"));
									IsHardbookedCommitted = Convert.ToBoolean(dr.GetValue("IsHardbookedCommitted"));

                                    ServiceSchedulerEnabled = Convert.ToBoolean(dr.GetValue("ServiceSchedulerEnabled"));
                                    // ResourceSuggestionEnabled stays 0 unless @MSP is 0 and the
                                    // project's ServiceSchedulerEnabled is off; see the
                                    // request-flag logic in the SQL.
                                    ResourceSuggestionEnabled = Convert.ToBoolean(dr.GetValue("ResourceSuggestionEnabled"));
                                    // TaskRequestEnabled is the bitwise AND of
                                    // RestrictTaskAssignments and AllowTaskResourceRequest.
                                    TaskRequestEnabled = Convert.ToBoolean(dr.GetValue("TaskRequestEnabled"));
                                    OpenTaskRestrictionEnabled = Convert.ToBoolean(dr.GetValue("OpenTaskRestrictionEnabled"));
									#region CoMgr and SumMgr Privileges

									// Full edit access overrides the per-project settings: every
									// co-manager and summary-manager privilege, and TaskManager,
									// become true regardless of the project's columns.
									if (FullEditAccess)
									{
										EditAccess = true;
										CoMgrAssignSumTask = true;
										CoMgrAddNewTask = true;
										CoMgrDeleteTask = true;

										SumMgrAddNewTask = true;
										SumMgrEditTask = true;
										SumMgrDeleteTask = true;

										TaskManager = true;
									}
									else
									{
										// Without full edit access, EditAccess means the user is
										// listed in ComanageMember for this project. With MTK off,
										// the column is already 0.
										EditAccess = dr.GetBoolean("EditAccess");

										// Co-manager task privileges follow the project's columns
										// only for users with EditAccess; other users get none of
										// them.
										if (EditAccess)
										{
											CoMgrAssignSumTask = dr.GetBoolean("CoMgrAssignSumTask");
											CoMgrAddNewTask = dr.GetBoolean("CoMgrAddNewTask");
											CoMgrDeleteTask = dr.GetBoolean("CoMgrDeleteTask");
										}
										else
										{
											CoMgrAssignSumTask = false;
											CoMgrAddNewTask = false;
											CoMgrDeleteTask = false;
										}

                                        // Summary-manager privileges are copied from the project
                                        // whether or not the user has EditAccess. With MTK off,
                                        // they are 0.
                                        SumMgrAddNewTask = dr.GetBoolean("SumMgrAddNewTask");
                                        SumMgrEditTask = dr.GetBoolean("SumMgrEditTask");
                                        SumMgrDeleteTask = dr.GetBoolean("SumMgrDeleteTask");

                                        // TaskManager is true when the user has a non-deleted
                                        // assignment on a project task whose WBS prefixes another
                                        // task's WBS. For example, an assignment on 1.2 qualifies
                                        // while a task 1.2.3 exists. The trailing dot keeps 1.2
                                        // from matching 1.20.
                                        TaskManager = dr.GetBoolean("TaskManager");
									}
									#endregion
								}
							}
						}
					}
					break;

                // Finds the newest TaskActivation for the project and resource by CreatedOn. The
                // CROSS APPLY counts ErrorLog rows of type F for that row's BackgroundProcessId,
                // so ErrorCount is 0 rather than missing when there are none. SchemaExists checks
                // CPTempDBSchemas for the name made of resource id, underscore and project id,
                // each cast to NVARCHAR(50).
                case "IsSavingInProgress":
                    // 2700 is only the builder's initial capacity; the text grows as needed.
                    StringBuilder sb12 = new StringBuilder(2700);
                    sb12.Append("SELECT TOP 1 ta.BackgroundProcessId, ta.ResourceId, Status, tt.ErrorCount, ");
                    sb12.Append("CASE WHEN EXISTS(SELECT TOP 1 1 FROM CPTempDBSchemas s WITH (NOLOCK) WHERE s.[schema] = CAST(@ResourceId AS NVARCHAR(50)) + '_' + CAST(@ProjectId AS NVARCHAR(50))) THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS SchemaExists ");
                    sb12.Append("FROM TaskActivation ta WITH (NOLOCK) ");
                    sb12.Append("CROSS APPLY ( ");
                    sb12.Append("SELECT COUNT(*) AS ErrorCount FROM ErrorLog e WITH (NOLOCK) ");
                    sb12.Append("WHERE e.ProcessId = ta.BackgroundProcessId AND e.ErrorType = 'F' ");
                    sb12.Append(") tt ");
                    sb12.Append("WHERE ta.ProjectId = @ProjectId AND ta.ResourceId = @ResourceId ORDER BY ta.CreatedOn DESC");

                    // These two are reset before the query so that a missing row reads as
                    // Guid.Empty and status 0. ErrorCount and TempDBSchemaExists are not reset and
                    // keep their prior values.
                    BackgroundProcessId = Guid.Empty;
                    Status = 0;
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb12.ToString()))
                    {
                        // Parameter names match the SQL text. The order of the AddInParameter
                        // calls does not matter because SQL Server parameters bind by name.
                        db.AddInParameter(dbCommand, "@ResourceId", System.Data.DbType.Guid, ResourceId);
                        db.AddInParameter(dbCommand, "@ProjectId", System.Data.DbType.Guid, ProjectId);
                        if (dbCommand != null)
                        {
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                            {
                                if (dr.Read())
                                {
                                    BackgroundProcessId = dr.GetGuid("BackgroundProcessId");
                                    // Overwrites the input ResourceId with the row's value, which
                                    // equals it because the WHERE clause filters on @ResourceId.
                                    ResourceId = dr.GetGuid("ResourceId");
                                    Status = dr.GetInt32("Status");
                                    ErrorCount = dr.GetInt32("ErrorCount");
                                    TempDBSchemaExists = dr.GetBoolean("SchemaExists");
                                }
                            }
                        }
                    }
                    break;

                // The SQL treats a project that was never rolled up as last rolled up 100 years
                // ago, so any dated task or assignment change triggers a rollup. For example, with
                // RollupLastDate yesterday and a task updated today, dbo.RollupProject runs. Only
                // when nothing changed does it check ReCalcCriticalPath and run
                // dbo.CalculateCriticalPath, so at most one procedure runs per call.
                case "RollupProject":
					var query = @"DECLARE @LastRollupDate DATETIME,  @CurrentDate DATETIME=GETDATE(), @DoRollUp BIT =0x0               
	   SELECT @LastRollupDate = ISNULL(p.RollupLastDate,DATEADD(yy,-100, @CurrentDate)) FROM Project p WITH (NOLOCK) WHERE ProjectId = @ProjectId
	   IF  EXISTS (SELECT TOP  1 1  FROM  Tasks t WITH (NOLOCK) WHERE t.ProjectId=@ProjectId AND t.UpdatedOn > @LastRollupDate) 
		  SET @DoRollUp=0x1
	   IF @DoRollUp=0x0  AND EXISTS(SELECT TOP 1 1  FROM TaskAssignment ta WITH (NOLOCK) 
		  WHERE ta.ProjectId=@ProjectId AND ta.UpdatedOn > @LastRollupDate)
		  SET @DoRollUp=0x1
	   IF @DoRollUp = 0x1
		  EXEC dbo.RollupProject @ProjectId
	                     
        IF @DoRollUp=0x0 AND EXISTS(SELECT TOP 1 1 FROM Project  WITH (NOLOCK) WHERE ProjectId=@ProjectID AND ReCalcCriticalPath=0x1)
	           BEGIN 
		          EXEC dbo.CalculateCriticalPath @ProjectId
	           END ";

					using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, query))
					{
						db.AddInParameter(dbCommand, "@ProjectId", System.Data.DbType.Guid, ProjectId);

						if (dbCommand != null)
						{
							// ExecuteNonQuery returns nothing that the command keeps; the
							// procedures' effects on the database are the only result.
							db.ExecuteNonQuery(dbCommand);
						}
					}

                    break;

				case "HasOriginateRequest":
					// Selects RequestNum for requests whose entity row points at this project with
					// entity type P and action C, compared case-insensitively through UPPER. It
					// keeps only those for which dbo.F_IsReqAvail returns more than 0 for the
					// user.
					StringBuilder hoReqSb = new StringBuilder(2700);
					hoReqSb.Append("SELECT R.RequestNum  ");
					hoReqSb.Append("FROM Request R  WITH (NOLOCK) INNER JOIN ");
					hoReqSb.Append("RequestEntity RE  WITH (NOLOCK) ON R.RequestId = RE.RequestId ");
					hoReqSb.Append("WHERE (UPPER(RE.RequestEntityType) = 'P') AND (UPPER(RE.Action) = 'C') AND (RE.EntityId = @projectId) ");
					hoReqSb.Append("and dbo.F_IsReqAvail(@loginUserId, R.RequestId, R.HelpDeskId, R.QueueId, 0) > 0  ");
					using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, hoReqSb.ToString()))
					{
						db.AddInParameter(dbCommand, "@projectId", DbType.Guid, ProjectId);
						// @loginUserId is bound to ResourceId, the resource passed to the factory,
						// not to the logged-in user from the global context.
						db.AddInParameter(dbCommand, "@loginUserId", DbType.Guid, ResourceId);
						if (dbCommand != null)
						{
							// ExecuteScalar returns the first column of the first row, or null
							// when no row matches. Any returned row sets Found, including one
							// whose RequestNum is NULL, since DBNull.Value is not null.
							object returnValue = db.ExecuteScalar(dbCommand);
							Found = (returnValue != null);
						}
					}
					break;
				case "GetStaffingWorkgroupForEngagement":
					using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, "SELECT AssociatedWorkgroup FROM Engagement WITH (NOLOCK) WHERE EngagementId = @EngagementId"))
					{
						db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, EngagementId);
						object returnValue = db.ExecuteScalar(dbCommand);
						// A missing row (null) and a NULL column (DBNull.Value) both map to null;
						// otherwise the boxed value is unboxed as a Guid.
						ReturnGuidValue = returnValue == null || returnValue == DBNull.Value ? (Guid?)null : (Guid)returnValue;
					}
					break;
                default:
                    // CommandType must be one of the names set by the factory methods;
                    // anything else fails here.
                    throw new NotImplementedException();
            }
        }

        #endregion

    }
}
