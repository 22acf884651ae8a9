/*
 * Loads the tasks of one project (optionally with their assignments) as one editable tree,
 * validates it as a whole, and saves every change in one database call. The static factories build
 * a criteria object, and the DataPortal sends it to the matching DataPortal_Fetch, which loads the
 * task list, a validator and the edit-past feature flag. The tree-level rules check the user
 * interface, locks and deletability of removed tasks, billing role changes and the PPW lock; some
 * of these rules query the database themselves. On insert or update each child writes into one
 * shared XML element, which SaveTaskTree sends to a stored procedure inside a transaction. After
 * commit, SaveTaskTree publishes the reported demand changes. Setting BypassValidation pushes
 * SuppressRuleCheck down to the tasks and their loaded child lists.
 */
using Albezo.CommonServices;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using Csla;
using System.Xml.Linq;
using System.Xml;
using System.Web;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.Repositories.Tasks;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.BusinessServices.Publishers;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Common;
using Albezo.CommonServices.Locking;
using Albezo.BusinessServices.ConfigurableFields.DataController;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Represents TaskEntity's tree structure, which allows hybrid-editing Task and Assignment.
    /// </summary>
    /// <remarks>
    /// This object contains hierarchical collection of TaskEntity and AssignmentEntity (nested collection).
    /// According to IsNew and IsDeleted (or MarkDeleted if IsNew) property of each object, direction of insert/update/delete is automatically decided.
    /// Direction of Save(Insert/Update/Delete) is decided from IsNew/IsDeleted of the object itself and its descendant (ex:Task relationship).
    /// </remarks>
    [Serializable()]
    public class TaskTreeEntity : CPBusinessBase<TaskTreeEntity>
    {
        /// <summary>
        /// The rules the tree itself breaks (those of its tasks and assignments aside).
        /// </summary>
        public Csla.Rules.BrokenRulesCollection GetBrokenRules()
        {
            // This holds only the results of the rules registered in AddRules on this object; a
            // caller who needs every failure must also read the broken rules of each task and
            // assignment.
            return BrokenRulesCollection;
        }

        #region Validation Codes

        /// <summary>
        /// Numeric codes joined to rule messages through CPUtilities.AppendCodeToMessage, so a
        /// caller can tell failures apart without parsing text. They are internal, so code anywhere
        /// in the assembly can use the same numbers. The values run 501 to 506 and then 550 to 636
        /// without gaps, so a new code has to take an unused number to stay unique.
        /// </summary>
        internal const int ValidationFieldGeneral = 501;
        internal const int ValidationFieldMandatory = 502;
        internal const int ValidationFieldOutOfRange = 503;
        internal const int ValidationFieldDuplicate = 504;
        internal const int ValidationFieldDuplicateWarning = 505;
        internal const int ValidationFieldSimilar = 506;
        internal const int ValidationTaskHasDuplicatedAsg = 550;
        internal const int ValidationTaskNotLocked = 551;
        internal const int ValidationTaskCannotBeIncompleted = 552;
        internal const int ValidationTaskAssociatedWithSplitBillingEng = 553;
        internal const int ValidationUnbilledTimeInvoicedToFixedFeeItem = 554;
        internal const int ValidationFixedFeeIsRequired = 555;
        internal const int ValidationInvalidPlannedStart = 556;
        internal const int ValidationInvalidPlannedFinish = 557;
        internal const int ValidationPlannedStartLaterThanFinish = 558;
        internal const int ValidationNoWorkingDaysBetweenStartAndFinish = 559;
        internal const int ValidationPlannedDaysExceedLimit = 560;
        internal const int ValidationPlannedFTEsExceedLimit = 561;
        internal const int ValidationPlannedHoursExceedLimit = 562;
        internal const int ValidationPlannedDatesInClosedFP = 563;
        internal const int ValidationPlannedDatesOutsideFP = 564;
        internal const int ValidationProductIsRequired = 565;
        internal const int ValidationMSPTaskNotCreatable = 566;
        internal const int ValidationMSPTaskNotEditable = 567;
        internal const int ValidationTaskIdLessThanZero = 568;
        internal const int ValidationTaskIdNotUnique = 569;
        internal const int ValidationWBSIsNullOrEmpty = 570;
        internal const int ValidationInvalidWBS = 571;
        internal const int ValidationWBSOrderLessThanOne = 572;
        internal const int ValidationWBSOrderNotUnique = 573;
        internal const int ValidationWBSNotUnique = 574;
        internal const int ValidationWBSNotEditable = 575;
        internal const int ValidationWBSOrderNotEditable = 576;
        internal const int ValidationDraftNotEditable = 577;
        internal const int ValidationPrimaryProductIsRequired = 578;
        internal const int ValidationProductNotUnique = 579;
        internal const int ValidationEngProductIsRequired = 580;
        internal const int ValidationEngProductNotUnique = 581;
        internal const int ValidationOpenTaskItemNotUnique = 582;
        internal const int ValidationItemNotInvoiced = 583;
        internal const int ValidationEffectiveDateIsRequired = 584;
        internal const int ValidationAppliedDateIsRequired = 585;
        internal const int ValidationInvalidAppliedDate = 586;
        internal const int ValidationTaskHasFailure = 587;
        internal const int ValidationTaskHasWarning = 588;
        internal const int ValidationTaskHasInformation = 589;
        internal const int ValidationPlannedStartOverridedByPredecessor = 590;
        internal const int ValidationSuccessorPlannedStartNotEditable = 591;
        internal const int ValidationSummaryTaskPlannedInfoOverridedByChild = 592;
        internal const int ValidationSummaryTaskPlannedInfoNotEditable = 593;
        internal const int ValidationAsgResourceNotEditable = 594;
        internal const int ValidationPlannedStartIsRequired = 595;
        internal const int ValidationPlannedFinishIsRequired = 596;
        internal const int ValidationAsgNoWorkingDaysBetweenStartAndFinish = 597;
        internal const int ValidationAsgPlannedDatesOutsideFP = 598;
        internal const int ValidationAsgPlannedDatesInPastFP = 599;
        internal const int ValidationForecastFinishEarlierThanActualStart = 600;
        internal const int ValidationForecastStartLaterThanForecastFinish = 601;
        internal const int ValidationPercentCompleteIsRequired = 602;
        internal const int ValidationPercentCompleteDuplicate = 603;
        internal const int ValidationPercentCompleteOutOfRange = 604;
        internal const int ValidationForecastStartNotEditable = 605;
        internal const int ValidationForecastFinishNotEditable = 606;
        internal const int ValidationPercentCompleteNotEditable = 607;
        internal const int ValidationRemainingHoursNotEditable = 608;
        internal const int ValidationRemainingEffortIsRequired = 609;
        internal const int ValidationRemainingEffortDuplicate = 610;
        internal const int ValidationRemainingEffortOutOfRange = 611;
        internal const int ValidationAsgHasFailure = 612;
        internal const int ValidationAsgHasWarning = 613;
        internal const int ValidationAsgHasInformation = 614;
        internal const int ValidationPredecessorItself = 615;
        internal const int ValidationPredecessorProjectNotEditable = 616;
        internal const int ValidationPredecessorNotEditable = 617;
        internal const int ValidationPredecessorNotUnique = 618;
        internal const int ValidationInvalidProductEntity = 619;
        internal const int ValidationInvalidTaskHistoryAppliedDate = 620;
        internal const int ValidationDeletedTaskNotLocked = 621;
        internal const int ValidationMSPTaskNotDeletable = 622;
        internal const int ValidationTaskHasTimeBooking = 623;
        internal const int ValidationTaskHasSubproject = 624;
        internal const int ValidationTaskHasExpense = 625;
        internal const int ValidationTaskHasAsgWithResourceRequest = 626;
        internal const int ValidationTaskHasAsgWithPlannedDateInPastFP = 627;
        internal const int ValidationAsgHasSubproject = 628;
        internal const int ValidationAsgHasTimeBooking = 629;
        internal const int ValidationAsgHasExpense = 630;
        internal const int ValidationMSPAsgNotDeletable = 631;
        internal const int ValidationAsgWithPlannedDateInPastFP = 632;
        internal const int ValidationVerifyAsgEffectiveDate = 633;
        internal const int ValidationPPWLockNotAcquired = 634;
        internal const int ValidationBillingRoleEffectiveDateEmpty = 635;
        internal const int ValidationNotValidBillingRoleEffectiveDate = 636;

        #endregion

        #region Business Methods

        /// <summary>
        /// Passed unchanged to both DemandChangePublisher calls after a successful save; nothing in
        /// this class assigns it, so it is null unless the caller sets it before Save.
        /// </summary>
        public Uri RequestUri { get; set; }

        /// <summary>
        /// Gets all items in "Tasks" element.
        /// </summary>
        public TaskEntityList Tasks
        {
            // Tasks is a registered CSLA property, so FieldManager.UpdateChildren reaches the list
            // during insert and update. The fetch and create methods fill it with LoadProperty,
            // and the private setter keeps callers from swapping the list.
            get { return ReadProperty(TasksProperty); }
            private set { SetProperty(TasksProperty, value); }
        }

        #region User Interface

        private UserInterface _userInterface;
        /// <summary>
        /// Gets or sets the application the user is using.
        /// </summary>
        /// <remarks>
        /// For API this is the 'User-Interface Header Value'.
        /// </remarks>
        public UserInterface UserInterface
        {
            get { return _userInterface; }
            set { _userInterface = value; }
        }

        #endregion

        #region Project ID

        /// <summary>
        /// Plain field filled by the fetch methods or by NewTree. It is used to scope the PPW
        /// deletion check and the PPW lock lookup, so a tree fetched by task ids that returns no
        /// tasks keeps Guid.Empty here.
        /// </summary>
        private Guid _projectId;

        /// <summary>
        /// Gets or sets the Project ID
        /// </summary>
        public Guid ProjectId
        {
            get { return _projectId; }
            set
            {
                _projectId = value;
            }
        }

        #endregion

        #region Resource Leveling Session ID

        private Guid _resourceLevelingSessionId = Guid.NewGuid();

        /// <summary>
        /// Gets or sets the Resource Leveling Session ID
        /// </summary>
        public Guid ResourceLevelingSessionId
        {
            get { return _resourceLevelingSessionId; }
            set { _resourceLevelingSessionId = value; }
        }

        #endregion

        #region PND Unit

        /// <summary>
        /// Only the three-argument NewTree overload sets this field. Otherwise it keeps its default
        /// enum value, and the switch in SaveTaskTree turns any unlisted value into an empty
        /// string.
        /// </summary>
        private PNDUnit _pndUnit;
        public PNDUnit PNDUnit
        {
            get { return _pndUnit; }
            set { _pndUnit = value; }
        }

        #endregion

        /// <summary>
        /// Set this to true if you want to SKIP business rule checks for Tasks and it's children
        /// </summary>
        public bool BypassValidation
        {
            // Being a registered property, setting it goes through PropertyHasChanged, which calls
            // SetSuppressRuleCheck. Tasks must therefore be loaded before this is set, because the
            // flags are pushed only onto tasks present at that moment. Tasks added later get the
            // flag from the SetBypassValidation helpers below.
            get { return ReadProperty(BypassValidationProperty); }
            set
            {
                // Every custom rule except ValidateUserInterface and ValidatePPWLock returns early
                // when this is true, so bypassing still requires a user interface value and, for
                // PPW, the project lock.
                SetProperty(BypassValidationProperty, value);
            }
        }

        /// <summary>
        /// Set on fetch and create from CPFeatures.CheckFeature for the logged-in user with the
        /// "MPP" key. Its only reader in this class is ValidateDeletedTasks, which passes it to
        /// both deletion checks.
        /// </summary>
        private bool _editPastFeature = false;

        internal bool EditPastFeature
        {
            get { return _editPastFeature; }
        }


        /// <summary>
        /// Fetched without criteria alongside the task list. The tree only reaches it from
        /// ValidateTaskTree; a null validator is tolerated there.
        /// </summary>
        internal TaskTreeValidatorEntity Validator
        {
            get { return ReadProperty(ValidatorProperty); }
            set { SetProperty(ValidatorProperty, value); }
        }


        #endregion


        #region Constructors
        /// <summary>
        /// Turning off IEditableObject keeps data binding from driving BeginEdit/CancelEdit/EndEdit
        /// on this object, so edit levels of the tree and its children change only through explicit
        /// calls.
        /// </summary>
        public TaskTreeEntity()
        {
            // This object manages complex logic.
            DisableIEditableObject = true;
        }
        #endregion

        #region Data Access Method

        /// <summary>
        /// Fetch Task tree of specified TaskIds.
        /// </summary>
        /// <param name="taskIds">List of task id.</param>
        /// <param name="userInterface">UserInterface of C(change),L(locking),O(open task acceptance) service.</param>
        /// <returns>A TaskTreeEntity object.</returns>
        public static TaskTreeEntity GetTasks(IEnumerable<Guid> taskIds, UserInterface userInterface = UserInterface.None)
        {
            // The two-argument criteria constructor never sets IncludeAssignment, so it reads as
            // false and the tasks come back without assignments. The criteria type picks
            // DataPortal_Fetch(CriteriaGetTasks).
            return DataPortal.Fetch<TaskTreeEntity>(new CriteriaGetTasks(taskIds, userInterface));
        }

        /// <summary>
        /// Fetch Task tree of specified TaskIds.
        /// </summary>
        /// <param name="taskIds">List of task id.</param>
        /// <param name="userInterface">UserInterface of C(change),L(locking),O(open task acceptance) service.</param>
        /// <returns>A TaskTreeEntity object.</returns>
        public static TaskTreeEntity GetTasksWithAssignments(IEnumerable<Guid> taskIds, UserInterface userInterface = UserInterface.None)
        {
            // Identical to GetTasks except that IncludeAssignment is true, so the same fetch
            // method also loads each task's assignments.
            return DataPortal.Fetch<TaskTreeEntity>(new CriteriaGetTasks(taskIds, true, userInterface));
        }

        private static TaskTreeEntity NewTree()
        {
            // Runs DataPortal_Create, which gives an empty task list, a validator and the feature
            // flag, but leaves ProjectId and UserInterface unset.
            return DataPortal.Create<TaskTreeEntity>();
        }

        public static TaskTreeEntity NewTree(Guid projectId, UserInterface userInterface)
        {
            // These are plain fields, so setting them right after creation does not make the new
            // tree dirty.
            var tree = NewTree();
            tree.ProjectId = projectId;
            tree.UserInterface = userInterface;
            return tree;
        }

        public static TaskTreeEntity NewTree(Guid projectId, UserInterface userInterface, PNDUnit pndUnit)
        {
            // Builds on the two-argument overload, then adds the unit that SaveTaskTree maps to
            // its one-letter code.
            var tree = NewTree(projectId, userInterface);
            tree.PNDUnit = pndUnit;
            return tree;
        }

        /// <summary>
        /// Maps the interface to the text code stored by the save procedure. For example
        /// TimesheetUI gives "TSK" and PPW gives "PPW". None, and any value without a case, falls
        /// to default and gives an empty string. It is internal and static, so other classes can
        /// use the same mapping without a tree.
        /// </summary>
        internal static string GetLockedFrom(UserInterface userInterface)
        {
            string lockedFrom = "CSL";
            switch (userInterface)
            {
                case UserInterface.API:
                    lockedFrom = "API";
                    break;
                case UserInterface.MSP:
                    lockedFrom = "MSP";
                    break;
                case UserInterface.PPW:
                    lockedFrom = "PPW";
                    break;
                case UserInterface.PW:
                    lockedFrom = "PW";
                    break;
                case UserInterface.RMW:
                    lockedFrom = "RMW";
                    break;
                case UserInterface.TimesheetUI:
                    lockedFrom = "TSK";
                    break;
                default:
                    lockedFrom = String.Empty;
                    break;
            }

            return lockedFrom;
        }

        
        /// <summary>
        /// Same criteria type as GetTasksByProjectIdWithAssignments, with IncludeAssignment false,
        /// so only the tasks are loaded.
        /// </summary>
        public static TaskTreeEntity GetTasksByProjectId(Guid projectId, UserInterface userInterface = UserInterface.None)
        {
            return DataPortal.Fetch<TaskTreeEntity>(new CriteriaGetTasksByProjectId(projectId, false, userInterface));
        }

        /// <summary>
        /// Fetch Task tree of specified Project ID.
        /// </summary>
        /// <param name="projectId">A Project ID.</param>
        /// <param name="userInterface">UserInterface of C(change),L(locking),O(open task acceptance) service.</param>
        /// <returns>A TaskTreeEntity object.</returns>
        public static TaskTreeEntity GetTasksByProjectIdWithAssignments(Guid projectId, UserInterface userInterface = UserInterface.None)
        {
            // Passes IncludeAssignment true, so the project's tasks arrive with their assignments.
            return DataPortal.Fetch<TaskTreeEntity>(new CriteriaGetTasksByProjectId(projectId, true, userInterface));
        }

        public static TaskTreeEntity GetTasksByChangedTasks(Guid projectId, IList<Guid> tasks, UserInterface userInterface = UserInterface.None)
        {
            // Only null is rejected; an empty list still goes through the DataPortal.
            if (tasks == null)
            {
                throw new ArgumentNullException("TaskTreeEntity.GetTasksByChangedTasks: list of the tasks cannot be null.");
            }
            // ProjectId travels in the criteria, so the resulting tree has its project set even
            // when no task is returned.
            return DataPortal.Fetch<TaskTreeEntity>(new CriteriaGetTasksBybyChangedTasks(projectId, tasks, userInterface));
        }

        /// <summary>
        /// Precondition for every fetch and create: GlobalContext must hold "LoggedInUser", because
        /// its ToString is called directly. The same criteria object is handed on to
        /// TaskEntityList, so that list needs a fetch method for each criteria type used here.
        /// </summary>
        internal void DataPortal_Fetch(CriteriaGetTasks criteria)
        {
            {
                InitializeIdentityFields();
                LoadProperty(TasksProperty, DataPortal.Fetch<TaskEntityList>(criteria));
                LoadProperty(ValidatorProperty, DataPortal.Fetch<TaskTreeValidatorEntity>());
                _editPastFeature = CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "MPP", false, true);
                this.UserInterface = criteria.UserInterface;
                // The project is taken from the first task only. When nothing is found, ProjectId
                // stays Guid.Empty, and PPW deletion and lock checks then run against that value.
                if (Tasks != null && Tasks.Count > 0)
                    ProjectId = Tasks[0].Project.Id;
            }
        }

        internal void DataPortal_Fetch(CriteriaGetTasksByProjectId criteria)
        {
            {
                InitializeIdentityFields();
                LoadProperty(TasksProperty, DataPortal.Fetch<TaskEntityList>(criteria));
                LoadProperty(ValidatorProperty, DataPortal.Fetch<TaskTreeValidatorEntity>());
                _editPastFeature = CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "MPP", false, true);
                this.UserInterface = criteria.UserInterface;
                // Taken from the criteria, not from the tasks, so it is set even for a project
                // with no tasks.
                ProjectId = criteria.ProjectId;
            }
        }

        internal void DataPortal_Fetch(CriteriaGetTasksBybyChangedTasks criteria)
        {
            InitializeIdentityFields();
            LoadProperty(TasksProperty, DataPortal.Fetch<TaskEntityList>(criteria));
            LoadProperty(ValidatorProperty, DataPortal.Fetch<TaskTreeValidatorEntity>());
            _editPastFeature = CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "MPP", false, true);
            this.UserInterface = criteria.UserInterface;
            // The fetch of changed tasks also loads the validator and feature flag, so rules
            // behave the same as for a full project fetch.
            ProjectId = criteria.ProjectId;
        }

        /// <summary>
        /// The criteria classes keep their values in registered properties set with LoadProperty,
        /// which lets CSLA serialize them across the data portal without running rules. They are
        /// internal, so only code in this assembly can build them.
        /// </summary>
        [Serializable()]
        internal class CriteriaGetTasks : CPCriteriaBase<CriteriaGetTasks>
        {
            public static readonly PropertyInfo<bool> _includeAssignment = RegisterProperty<bool>(c => c.IncludeAssignment);
            internal Boolean IncludeAssignment
            {
                get { return ReadProperty(_includeAssignment); }
                set
                {
                    LoadProperty(_includeAssignment, value);
                }
            }

            public static readonly PropertyInfo<IEnumerable<Guid>> _taskIds = RegisterProperty<IEnumerable<Guid>>(c => c.TaskIds);
            internal IEnumerable<Guid> TaskIds
            {
                get { return ReadProperty(_taskIds); }
                set
                {
                    LoadProperty(_taskIds, value);
                }
            }

            public static readonly PropertyInfo<UserInterface> _userInterface = RegisterProperty<UserInterface>(c => c.UserInterface);
            internal UserInterface UserInterface
            {
                get { return ReadProperty(_userInterface); }
                set
                {
                    LoadProperty(_userInterface, value);
                }
            }

            /// <summary>
            /// Used by GetTasksWithAssignments; every field is set explicitly.
            /// </summary>
            internal CriteriaGetTasks(IEnumerable<Guid> taskIds, bool includeAssignment, UserInterface userInterface)
            {
                TaskIds = taskIds;
                IncludeAssignment = includeAssignment;
                UserInterface = userInterface;
            }

            /// <summary>
            /// Leaves IncludeAssignment at its unset value, which ReadProperty returns as false.
            /// </summary>
            internal CriteriaGetTasks(IEnumerable<Guid> taskIds, UserInterface userInterface)
            {
                TaskIds = taskIds;
                UserInterface = userInterface;
            }
        }

        [Serializable()]
        internal class CriteriaGetTasksByProjectId : CPCriteriaBase<CriteriaGetTasksByProjectId>
        {
            public static readonly PropertyInfo<Guid> _projectId = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(_projectId); }
                set
                {
                    LoadProperty(_projectId, value);
                }
            }

            public static readonly PropertyInfo<bool> _includeAssignment = RegisterProperty<bool>(c => c.IncludeAssignment);
            internal Boolean IncludeAssignment
            {
                get { return ReadProperty(_includeAssignment); }
                set
                {
                    LoadProperty(_includeAssignment, value);
                }
            }

            public static readonly PropertyInfo<UserInterface> _userInterface = RegisterProperty<UserInterface>(c => c.UserInterface);
            internal UserInterface UserInterface
            {
                get { return ReadProperty(_userInterface); }
                set
                {
                    LoadProperty(_userInterface, value);
                }
            }

            internal CriteriaGetTasksByProjectId(Guid projectId, bool includeAssignment, UserInterface userInterface)
            {
                ProjectId = projectId;
                IncludeAssignment = includeAssignment;
                UserInterface = userInterface;
            }
        }

        [Serializable()]
        internal class CriteriaGetTasksBybyChangedTasks : CPCriteriaBase<CriteriaGetTasksBybyChangedTasks>
        {
            public static readonly PropertyInfo<Guid> _projectId = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(_projectId); }
                set
                {
                    LoadProperty(_projectId, value);
                }
            }

            /// <summary>
            /// The property keeps its lowercase name; callers and the task list's fetch refer to it
            /// as changedTasks.
            /// </summary>
            public static readonly PropertyInfo<IList<Guid>> _changedTasks = RegisterProperty<IList<Guid>>(c => c.changedTasks);
            internal IList<Guid> changedTasks
            {
                get { return ReadProperty(_changedTasks); }
                set
                {
                    LoadProperty(_changedTasks, value);
                }
            }

            public static readonly PropertyInfo<UserInterface> _userInterface = RegisterProperty<UserInterface>(c => c.UserInterface);
            internal UserInterface UserInterface
            {
                get { return ReadProperty(_userInterface); }
                set
                {
                    LoadProperty(_userInterface, value);
                }
            }

            internal CriteriaGetTasksBybyChangedTasks(Guid projectId, IList<Guid> changedTasks, UserInterface userInterface)
            {
                ProjectId = projectId;
                this.changedTasks = changedTasks;
                UserInterface = userInterface;
            }
        }

        /// <summary>
        /// Store this object to the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            {
                // A fresh root per save. UpdateChildren passes it to each child's update method,
                // so whatever the tasks and their children add ends up here. SaveTaskTree must run
                // after UpdateChildren: called first, it would send an empty root.
                XElement root = new XElement("root");
                base.DataPortal_Update();

                // The children run before the database call, so any exception they throw stops the
                // save before the transaction in SaveTaskTree is opened.
                FieldManager.UpdateChildren(root);
                SaveTaskTree(root);
            }
        }

        protected override void DataPortal_Create()
        {
            {
                // An empty but non-null list, so SetSuppressRuleCheck and the rules can enumerate
                // Tasks on a new tree without a null check.
                LoadProperty(TasksProperty, Csla.DataPortal.Create<TaskEntityList>());
                LoadProperty(ValidatorProperty, Csla.DataPortal.Fetch<TaskTreeValidatorEntity>());
                _editPastFeature = CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString(), "MPP", false, true);

            }
        }

        /// <summary>
        /// Store this object to the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            {
                // Insert follows the same path as update, because the stored procedure receives
                // one XML document and works out the direction of each change from its content.
                XElement root = new XElement("root");

                base.DataPortal_Insert();

                FieldManager.UpdateChildren(root);
                SaveTaskTree(root);
            }
        }

        #endregion

        #region Business Rules

        /// <summary>
        /// The base rules are registered first and the tree's own rules after them.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            AddRules();
        }

        /// <summary>
        /// These rules look at the whole tree rather than a single property. Two of them
        /// (deletability and billing roles) open database connections, so running rules on a dirty
        /// tree costs round trips.
        /// </summary>
        private void AddRules()
        {
            // User interface must have value.
            BusinessRules.AddRule(new ValidateUserInterface());
            // Runs before the deletability check, so a tree with unlocked deleted tasks gets the
            // lock error even when the database would also reject the deletion.
            BusinessRules.AddRule(new ValidateDeletedTasksLock());
            BusinessRules.AddRule(new ValidateDeletedTasks());
            // Besides its rule results, this rule also writes rate information and broken-rule
            // lists onto the affected assignments.
            BusinessRules.AddRule(new ValidateBillingRoleUpdatedAssignments());
            BusinessRules.AddRule(new ValidateTaskTree());
            // Registered last; unlike the others, it does not honor BypassValidation.
            BusinessRules.AddRule(new ValidatePPWLock());
        }
        #region Property
        /// <summary>
        /// Registration is static, so these PropertyInfo objects are shared by all instances and
        /// are what ReadProperty, SetProperty and LoadProperty use above.
        /// </summary>
        public static readonly PropertyInfo<TaskEntityList> TasksProperty = RegisterProperty<TaskEntityList>(t => t.Tasks);
        public static readonly PropertyInfo<TaskTreeValidatorEntity> ValidatorProperty = RegisterProperty<TaskTreeValidatorEntity>(t => t.Validator);
        public static readonly PropertyInfo<bool> BypassValidationProperty = RegisterProperty<bool>(t => t.BypassValidation);
        #endregion

        #region Custom Rule
        /// <summary>
        /// Make sure that user interface header value is specified.
        /// </summary>
        private class ValidateUserInterface : CPBusinessRule
        {
            public ValidateUserInterface()
                : base(null, String.Empty, String.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                TaskTreeEntity entity = (TaskTreeEntity)context.Target;

                // None is the value a tree has when no factory or caller set the interface, for
                // example a tree made by the private NewTree or a fetch called with the default
                // argument.
                if (entity.UserInterface == UserInterface.None)
                {
                    context.AddErrorResult("x-UserInterface is not specified.");
                }
            }
        }

        private class ValidateTaskTree : CPBusinessRule
        {
            public ValidateTaskTree()
                : base(null, String.Empty, String.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                TaskTreeEntity entity = (TaskTreeEntity)context.Target;

                // It does nothing when bypassing or when nothing has changed.
                if (entity.BypassValidation || !entity.IsDirty)
                    return;

                if(entity.Validator != null)
                    entity.Validator.IsValidated = !entity.Validator.IsValidated;
            }
        }

        /// <summary>
        /// Tasks to be deleted must be locked.
        /// </summary>
        private class ValidateDeletedTasksLock : CPBusinessRule
        {
            public ValidateDeletedTasksLock()
                : base(null, String.Empty, String.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                TaskTreeEntity target = (TaskTreeEntity)context.Target;
                // PPW saves skip this check; for PPW the project-wide lock checked by
                // ValidatePPWLock is required instead.
                if (target.BypassValidation || target.UserInterface == UserInterface.PPW || !target.IsDirty)
                    return;

                if (target.Tasks == null)
                    return;

                // A deleted task counts as unlocked when it has no record lock at all or its lock
                // status is anything other than Locked. For example, with three deleted tasks
                // where one is locked and one has a null lock, the query yields one id and the
                // rule fails.
                var deletedTasks = target.Tasks.GetDeletedTasks().Where(task => task.RecordLock == null || task.RecordLock.LockStatus != LockStatus.Locked).Select(task => task.TaskId);

                if (deletedTasks.Any())
                {
                    // One error is added no matter how many deleted tasks are unlocked; the ids
                    // are not included in the message.
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage("x-Task(s) to be deleted has not been locked.",
                        TaskTreeEntity.ValidationDeletedTaskNotLocked));
                }
            }
        }

        /// <summary>
        /// Deleted Tasks and Assignments must be deletable.
        /// </summary>
        private class ValidateDeletedTasks : CPBusinessRule
        {
            public ValidateDeletedTasks()
                : base(null, String.Empty, String.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                TaskTreeEntity entity = (TaskTreeEntity)context.Target;
                if (entity.BypassValidation || !entity.IsDirty)
                    return;

                if (entity.Tasks == null)
                    return;

                // Builds the document sent for the check: root holds a tasks element with one t
                // element per deletable task and an assignments element with one ta element per
                // deletable assignment, each carrying an Id attribute.
                XElement root = new XElement("root");
                XElement tasksElement = new XElement("tasks");
                Csla.Core.MobileList<TaskEntity> deletedTasks = entity.Tasks.GetDeletedTasks();
                Csla.Core.MobileList<AssignmentEntity> deletedAssignments = new Csla.Core.MobileList<AssignmentEntity>();
                XElement assignmentsElement = new XElement("assignments");
                // Assignments are collected only from tasks whose assignment lists are already
                // loaded, so this check never forces a load of assignments.
                foreach (TaskEntity t in entity.Tasks)
                {
                    if (t.IsAssignmentsLoaded)
                        deletedAssignments.AddRange(t.AssignmentEntityItems.GetDeletedAssignments());
                }
                if (deletedAssignments.Count > 0)
                {
                    foreach (AssignmentEntity a in deletedAssignments)
                    {
                        // Assignments that were never saved are skipped, and so are ones with an
                        // MSP unique id other than null or 0. For example an assignment with
                        // MSPAssignmentUniqueId 7 is silently left out of the check, whereas an
                        // MSP-linked task below gets an error.
                        if (!a.IsNew && (a.MSPAssignmentUniqueId == null || a.MSPAssignmentUniqueId == 0))
                        {
                            assignmentsElement.Add(new XElement("ta", new XAttribute("Id", a.TaskAssignmentId.ToString())));
                        }
                    }
                }

                foreach (TaskEntity t in deletedTasks)
                {
                    // A task that was never saved has no database rows to check.
                    if (t.IsNew)
                        continue;

                    // Each deleted task with a positive MSP id adds its own error and is kept out
                    // of the XML, so the database check below sees only the non-MSP tasks.
                    if (t.MSPTaskUniqueID > 0)
                    {
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage("x-The project is linked to MSP. The task cannot be deleted.",
                            TaskTreeEntity.ValidationMSPTaskNotDeletable));
                    }
                    else
                    {
                        tasksElement.Add(new XElement("t", new XAttribute("Id", t.TaskId.ToString())));
                    }
                }
                // The test is on the collected lists, not on the XML, so the database is still
                // called when every entry was skipped (for example only new tasks were deleted);
                // it then gets empty tasks and assignments elements.
                if (deletedTasks.Count > 0 || deletedAssignments.Count > 0)
                {
                    root.Add(tasksElement);
                    root.Add(assignmentsElement);
                    int resultCode = 0;
                    // PPW deletions are checked through TempDbTasksRepository with the user and
                    // project; every other interface goes to TaskCommand, which needs neither.
                    if (entity.UserInterface == UserInterface.PPW)
                    {
                        TempDbTasksRepository _tasksRepository = new TempDbTasksRepository();
                        resultCode = _tasksRepository.ValidateDeletion(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), entity.ProjectId, root.ToString(), entity.EditPastFeature);
                    }
                    else
                    {
                        resultCode = TaskCommand.ValidateDeleteTasks(root.ToString(), entity.EditPastFeature).ReturnInt32;
                    }
                    // The database returns one code. Each code below adds a single error built
                    // from page-content strings joined with a validation code; only one failure is
                    // reported per save attempt even if several apply.
                    switch (resultCode)
                    {
                        // Codes 1 to 7 concern tasks, and 21 to 25 concern assignments.
                        case 1:
                            var pageContentNameValueList = PageContentNameValueList.GetStrings("94204");
                            var errorMessage = pageContentNameValueList.GetPageContentValue("94204");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationTaskHasTimeBooking));
                            break;
                        case 2:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("64241");
                            errorMessage = pageContentNameValueList.GetPageContentValue("64241");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationTaskHasSubproject));
                            break;
                        // Codes 3 and 4 add no result, so deletion is allowed to go ahead for
                        // them.
                        case 3:
                        case 4:
                            break;
                        case 5:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("99892");
                            errorMessage = pageContentNameValueList.GetPageContentValue("99892");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationTaskHasExpense));
                            break;
                        // Two page-content strings are joined with a space to make the message;
                        // codes 7, 24 and 25 do the same.
                        case 6:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79814");
                            errorMessage = pageContentNameValueList.GetPageContentValue("79814");
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79815");
                            errorMessage += " " + pageContentNameValueList.GetPageContentValue("79815");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationTaskHasAsgWithResourceRequest));
                            break;
                        case 7:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79814");
                            errorMessage = pageContentNameValueList.GetPageContentValue("79814");
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79787");
                            errorMessage += " " + pageContentNameValueList.GetPageContentValue("79787");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationTaskHasAsgWithPlannedDateInPastFP));
                            break;
                        case 21:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("60642");
                            errorMessage = pageContentNameValueList.GetPageContentValue("60642");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationAsgHasSubproject));
                            break;
                        case 22:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("94205");
                            errorMessage = pageContentNameValueList.GetPageContentValue("94205");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationAsgHasTimeBooking));
                            break;
                        case 23:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("99202");
                            errorMessage = pageContentNameValueList.GetPageContentValue("99202");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationAsgHasExpense));
                            break;
                        case 24:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79783");
                            errorMessage = pageContentNameValueList.GetPageContentValue("79783");
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79786");
                            errorMessage += " " + pageContentNameValueList.GetPageContentValue("79786");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationMSPAsgNotDeletable));
                            break;
                        case 25:
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79785");
                            errorMessage = pageContentNameValueList.GetPageContentValue("79785");
                            pageContentNameValueList = PageContentNameValueList.GetStrings("79786");
                            errorMessage += " " + pageContentNameValueList.GetPageContentValue("79786");
                            context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, TaskTreeEntity.ValidationAsgWithPlannedDateInPastFP));
                            break;
                        // Zero and any code not listed here add no result.
                        default:
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// When BillingRole is updated on children Assignment, need a check if the updated Assignment has TimeBooking, Subproject,Expense, UnbilledAmt with non-zero value
        /// </summary>
        private class ValidateBillingRoleUpdatedAssignments : CPBusinessRule
        {
            public ValidateBillingRoleUpdatedAssignments()
                : base(null, String.Empty, String.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                TaskTreeEntity entity = (TaskTreeEntity)context.Target;
                // Both the XML element and the rule list are created before the early returns
                // below.
                XElement assignmentsElement = new XElement("assignments");
                List<ValidationRule> ruleList = new List<ValidationRule>();

                // Like the lock check, this rule skips PPW trees, and it skips bypassed or
                // unchanged trees.
                if (entity.BypassValidation || !entity.IsDirty || entity.UserInterface == UserInterface.PPW)
                    return;

                if (entity.Tasks == null)
                    return;

                Csla.Core.MobileList<AssignmentEntity> updatedAssignments = new Csla.Core.MobileList<AssignmentEntity>();
                foreach (TaskEntity t in entity.Tasks)
                {
                    // Only changed tasks with loaded assignments are looked at, so a billing role
                    // change on an assignment whose task is not dirty is not checked here.
                    if (t.IsDirty && t.IsAssignmentsLoaded)
                        updatedAssignments.AddRange(t.AssignmentEntityItems.GetBillingRoleUpdatedAssignments());
                }

                // Without updated assignments the rule ends before opening a connection.
                if (updatedAssignments.Count <= 0)
                    return;

                foreach (AssignmentEntity a in updatedAssignments)
                {
                    // Attribute names here are lowercase ("id", "billingroleid"), unlike the "Id"
                    // used by the deletion check. Every updated assignment needs a non-null
                    // BillingRole for this line to work.
                    assignmentsElement.Add(new XElement("ta",
                        new XAttribute("id", a.TaskAssignmentId.ToString()),
                        new XAttribute("billingroleid", a.BillingRole.Id.ToString())
                        ));
                }

                // Call a stored procedure to check if the updated ones has TimeBooking, Subproject.
                Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
                // This check opens its own connection with no transaction, separate from the one
                // SaveTaskTree uses later.
                using (SqlConnection cn = (SqlConnection)db.CreateConnection())
                {
                    cn.Open();
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(
                        db,
                        "dbo.CSLA_Task_ValidateBillingRoleUpdated"))
                    {
                        db.AddInParameter(cmd, "@strXML", DbType.Xml, assignmentsElement.ToString());

                        using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (reader.Read())
                            {
                                // Each result row is matched back to an updated assignment by the
                                // AssignmentId column.
                                AssignmentEntity currentAssignment = updatedAssignments.FirstOrDefault(a => a.TaskAssignmentId.Equals(reader.GetGuid("AssignmentId")));

                                // No effective date from the database gives a warning on the tree
                                // and a warning entry for the assignment, not an error, so it does
                                // not block the save on its own.
                                if (reader.GetSmartDate("BillingRoleEffectiveDate") == null)
                                {
                                    var message = PageContentNameValueList.GetStrings("60070").GetPageContentValue("60070");
                                    context.AddWarningResult(CPUtilities.AppendCodeToMessage(message, TaskTreeEntity.ValidationVerifyAsgEffectiveDate));
                                    ruleList.Add(new ValidationRule()
                                    {
                                        ErrorCode = -1,
                                        Type = ValidationRule.ErrorType.Warning,
                                        ErrorMessage = message
                                    });
                                }
                                else
                                {
                                    // Example: if the database date is day D and the assignment's
                                    // date is also D, then D plus one day is later than D and an
                                    // error is recorded. An assignment date of D+1 or later
                                    // passes. The message shows D+1 as a short date.
                                    DateTime newBillingRoleEffectiveDate = (DateTime)reader.GetSmartDate("BillingRoleEffectiveDate");
                                    if (currentAssignment.BillingRoleEffectiveDate.HasValue && newBillingRoleEffectiveDate.AddDays(1) > currentAssignment.BillingRoleEffectiveDate.Value)
                                    {
                                        PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("60130");
                                        var message = pageContent.GetPageContentValue(pageContent.GetPageContentValue("60130"), new string[] { newBillingRoleEffectiveDate.AddDays(1).ToShortDateString() });
                                        // This error goes only onto the assignment through
                                        // ValidationBrokenRules, not into the tree's rule context.
                                        ruleList.Add(new ValidationRule()
                                        {
                                            ErrorCode = -1,
                                            Type = ValidationRule.ErrorType.Error,
                                            ErrorMessage = message
                                        });
                                    }
                                }
                                // Every matched row is handed to the assignment, whether or not
                                // the date check failed.
                                currentAssignment.UpdateBillingRateInfo(reader);
                                currentAssignment.ValidationBrokenRules = ruleList;

                                ruleList.Clear();
                            }
                        }
                    }
                    cn.Close();
                }
            }
        }

        #endregion

        #region persistence
        /// <summary>
        /// Sends the XML collected from all children to dbo.CSLA_Task_SaveTasks in one transaction,
        /// reads back which projects and resources have changed demand, and publishes those changes
        /// once the commit has succeeded.
        /// </summary>
        private void SaveTaskTree(XElement root)
        {
            // An interface without a mapping is sent as an empty string.
            String lockedFrom = GetLockedFrom(UserInterface);

            List<DemandChange> demandChanges = new List<DemandChange>();
            List<DemandChange> assignmentDemandChanges = new List<DemandChange>();

            String pndUnit;

            // This maps the PNDUnit enum to the one-letter code that the save procedure expects.
            // Any value not listed here, PlatformDefault among them, is sent as an empty string.
            switch (PNDUnit)
            {
                case PNDUnit.Hours:
                    pndUnit = "H";
                    break;
                case PNDUnit.Days:
                    pndUnit = "D";
                    break;
                case PNDUnit.FullTimeEquivalents:
                    pndUnit = "F";
                    break;
                default:
                    pndUnit = string.Empty;
                    break;
            }

            // Both callers pass a new root, so in this class the database path always runs.
            if (root != null)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                using (SqlConnection cn = (SqlConnection) db.CreateConnection())
                {
                    cn.Open();
                    // The transaction covers only the save procedure; the deletion and billing
                    // role checks used their own connections earlier.
                    SqlTransaction transaction = cn.BeginTransaction();

                    try
                    {
                        using (DbCommand cmd =
                            CPUtilities.GetStoredProcCommand(
                                db,
                                "dbo.CSLA_Task_SaveTasks"))
                        {
                            // LoggedInUser is parsed strictly here, so a missing or non-Guid value
                            // throws inside the try and rolls the transaction back.
                            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                            db.AddInParameter(cmd, "@UserInterface", DbType.String, lockedFrom);
                            db.AddInParameter(cmd, "@SessionId", DbType.Guid, ResourceLevelingSessionId);
                            db.AddInParameter(cmd, "@PNDUnit", DbType.String, pndUnit);
                            db.AddInParameter(cmd, "@TasksXml", DbType.Xml, root.ToString());

                            // The procedure is read as up to three result sets, in order: a WBS
                            // recalculation result, the project demand changes, then the
                            // assignment demand changes.
                            using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd, transaction)))
                            {
                                if (reader.Read())
                                {
                                    reader.GetInt32("RecalculateWBSOutput");
                                }
                                if (reader.NextResult())
                                {
                                    while (reader.Read())
                                    {
                                        // Column 0 holds the id and column 1 a flag; true records
                                        // the id as Deleted, false as Changed.
                                        demandChanges.Add(new DemandChange(reader.GetBoolean(1) ? ChangeType.Deleted : ChangeType.Changed, reader.GetGuid(0)));
                                    }
                                }
                                // A missing result set is simply skipped, leaving that list empty,
                                // which then publishes nothing new.
                                if (reader.NextResult())
                                {
                                    while (reader.Read())
                                    {
                                        assignmentDemandChanges.Add(new DemandChange(reader.GetBoolean(1) ? ChangeType.Deleted : ChangeType.Changed, reader.GetGuid(0)));
                                    }
                                }
                            }
                        }

                        // Commit comes before publishing, so changes are only announced for a
                        // transaction that succeeded.
                        transaction.Commit();

                        Guid userId;
                        Guid sessionId;
                        // Unlike the parse at the top, TryParse with a null-conditional call
                        // leaves Guid.Empty when a value is missing or malformed instead of
                        // throwing.
                        Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out userId);
                        Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(), out sessionId);
                        // Project demand and assignment demand are published separately, tagged
                        // Project and Resource respectively.
                        DemandChangePublisher.PublishDemandChanges(userId, sessionId, RequestUri, demandChanges, ResourceScheduling.DemandType.Project);
                        DemandChangePublisher.PublishDemandChanges(userId, sessionId, RequestUri, assignmentDemandChanges, ResourceScheduling.DemandType.Resource);
                    }
                    catch (Exception)
                    {
                        // The rethrow keeps the original exception and stack for the caller after
                        // the database changes are undone.
                        transaction.Rollback();
                        throw;
                    }
                }
            }
        }
        #endregion

        protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
        {
            base.PropertyHasChanged(property);
            // Only BypassValidation triggers the cascade; other property changes take the normal
            // base handling alone.
            if (property.Name == "BypassValidation")
            {
                SetSuppressRuleCheck();
            }
        }

        /// <summary>
        /// Set SuppressRuleCheck if the parent tree bypasses validation.
        /// </summary>
        /// <param name="entity">Child entity of Tasktree entity.</param>
        internal static void SetBypassValidationChildrenList<T>(T entity) where T : CPBusinessBase<T>
        {
            // A task sits in TaskEntityList, whose parent is the tree, so two Parent steps reach
            // the tree. For an object placed elsewhere, the cast gives null and nothing changes.
            TaskTreeEntity parentEntity = entity.Parent?.Parent as TaskTreeEntity;
            if (parentEntity != null &&
                parentEntity.BypassValidation)
            {
                // This only ever turns suppression on; an entity outside a bypassing tree keeps
                // whatever flag it had.
                entity.SuppressRuleCheck = true;
            }
        }

        /// <summary>
        /// Set SuppressRuleCheck of the grand child if the parent tree bypasses validation.
        /// </summary>
        /// <param name="entity">Child entity of Tasktree entity.</param>
        internal static void SetBypassValidationForGrandChild<T, CT>(T entity, CT grandChildEntity)
            where T : CPBusinessBase<T>
            where CT : CPBusinessBase<CT>
        {
            // The tree is found through the entity passed in, but the flag is set on the separate
            // grand child, which may not be attached yet.
            TaskTreeEntity parentEntity = entity.Parent?.Parent as TaskTreeEntity;
            if (parentEntity != null &&
                parentEntity.BypassValidation)
            {
                grandChildEntity.SuppressRuleCheck = true;
            }
        }

        internal static void SetBypassValidationForGrandChildrenList<T>(T entity) where T : CPBusinessBase<T>
        {
            // Four Parent steps fit an item inside a per-task list, for example item, its list,
            // the task, then the task list, before reaching the tree.
            TaskTreeEntity parentEntity = entity.Parent?.Parent?.Parent?.Parent as TaskTreeEntity;
            if (parentEntity != null &&
                parentEntity.BypassValidation)
            {
                entity.SuppressRuleCheck = true;
            }
        }
        /// <summary>
        /// This method sets SuppressRuleCheck of this object and its children.
        /// </summary>
        private void SetSuppressRuleCheck()
        {
            // Turning bypass on suppresses rules on every task and every loaded child list.
            // Turning it off only re-enables rules when the interface is PPW; for other interfaces
            // the flags already set stay as they are.
            if (BypassValidation)
            {
                foreach (TaskEntity task in Tasks)
                {
                    //Set SuppressRuleCheck on task and dirty
                    TaskTreeEntity.ApplySuppressRuleCheck(task, suppressRuleCheck: true);
                    //Set SuppressRuleCheck on assignment and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.AssignmentEntityItems, task.IsAssignmentsLoaded, suppressRuleCheck: true);
                    //Set SuppressRuleCheck on dependency and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.DependencyItems, task.IsDependenciesLoaded, suppressRuleCheck: true);
                    //Set SuppressRuleCheck on TaskEngagementProduct and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.TaskEngagementProductItems, task.IsTaskEngagementProductItemsLoaded, suppressRuleCheck: true);
                    //Set SuppressRuleCheck on TaskHistory and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.TaskHistoryEntityItems, task.IsTaskHistoryEntityItemsLoaded, suppressRuleCheck: true);

                    //Set SuppressRuleCheck on OpenTaskAccess and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.OpenTaskAccessItems, task.IsOpenTaskAccessItemsLoaded, suppressRuleCheck: true);


                    //Set SuppressRuleCheck on ProductAssociate and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.ProductAssociateItems, task.IsProductAssociateItemsLoaded, suppressRuleCheck: true);
                }
            }
            else if (this.UserInterface == UserInterface.PPW)
            {
                // Draft tasks that are not being activated keep their suppression, so for example
                // a draft task with Activate false still skips its rules after bypass is turned
                // off.
                foreach (TaskEntity task in Tasks.Where(t => !t.Draft || t.Activate))
                {
                    //Unset SuppressRuleCheck on task and dirty
                    TaskTreeEntity.ApplySuppressRuleCheck(task, suppressRuleCheck: false);
                    //Unset SuppressRuleCheck on assignment and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.AssignmentEntityItems, task.IsAssignmentsLoaded, suppressRuleCheck: false);
                    //Unset SuppressRuleCheck on dependency and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.DependencyItems, task.IsDependenciesLoaded, suppressRuleCheck: false);
                    //Unset SuppressRuleCheck on TaskEngagementProduct and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.TaskEngagementProductItems, task.IsTaskEngagementProductItemsLoaded, suppressRuleCheck: false);
                    //Unset SuppressRuleCheck on TaskHistory and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.TaskHistoryEntityItems, task.IsTaskHistoryEntityItemsLoaded, suppressRuleCheck: false);
                    //Unset SuppressRuleCheck on OpenTaskAccess and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.OpenTaskAccessItems, task.IsOpenTaskAccessItemsLoaded, suppressRuleCheck: false);
                    //Unset SuppressRuleCheck on ProductAssociate and dirty
                    TaskTreeEntity.ApplySuppressRuleCheckToItems(() => task.ProductAssociateItems, task.IsProductAssociateItemsLoaded, suppressRuleCheck: false);
                }
            }
        }

        /// <summary>
        /// Set SuppressRuleCheck and reset the item if this made it dirty.
        /// </summary>
        internal static void ApplySuppressRuleCheck<T>(T item, bool suppressRuleCheck) where T : CPBusinessBase<T>, IReset
        {
            // The dirty state is read first so that a change caused only by setting the flag can
            // be told apart from a real edit.
            bool isDirty = item.IsDirty;
            item.SuppressRuleCheck = suppressRuleCheck;

            // Example: a clean task becomes dirty just from SuppressRuleCheck and is reset to
            // clean. A task that was already dirty is left dirty, so its pending edits are still
            // saved.
            if (!isDirty && item.IsDirty)
                item.Reset();
        }
        /// <summary>
        /// Applies ApplySuppressRuleCheck to each item of a loaded list.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="items"></param>
        /// <param name="isLoaded"></param>
        /// <param name="suppressRuleCheck"></param>
        internal static void ApplySuppressRuleCheckToItems<T>(Func<IEnumerable<T>> items, bool isLoaded, bool suppressRuleCheck) where T : CPBusinessBase<T>, IReset
        {
            // The list is passed as a delegate so that its property is read only after isLoaded is
            // known to be true; an unloaded list is never touched, which avoids loading it just to
            // set flags.
            if (!isLoaded) return;
            foreach (var item in items.Invoke())
            {
                TaskTreeEntity.ApplySuppressRuleCheck(item, suppressRuleCheck: suppressRuleCheck);
            }
        }
        #endregion

        /// <summary>
        /// The PPW lock must be acquired when existing tasks are saved from PPW.
        /// </summary>
        private class ValidatePPWLock : CPBusinessRule
        {
            public ValidatePPWLock()
                : base(null, String.Empty, String.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                TaskTreeEntity target = (TaskTreeEntity)context.Target;
                // Only PPW trees are checked, and BypassValidation does not skip this rule.
                if (target.UserInterface != UserInterface.PPW)
                    return;

                // The lock is required only when the tree holds no new tasks. For example a tree
                // with one new and three existing tasks skips the lock lookup entirely, while a
                // tree with only existing tasks needs the logged-in user to hold the PPW lock on
                // the project.
                if (!target.Tasks.Any(t => t.IsNew) && !RecordLockEntity.IsPPWLockAcquired(target.ProjectId, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())))
                {
                    PageContentNameValueList pageContentList = PageContentNameValueList.GetStrings("56882");
                    // The message text comes from page content and is tagged with
                    // ValidationPPWLockNotAcquired so callers can recognise this failure.
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(pageContentList.GetPageContentValue("56882"), TaskTreeEntity.ValidationPPWLockNotAcquired));
                }
            }
        }
    }
}
