/*
 * Holds one row of task data for a timesheet: the task, its customer, engagement, project, work
 * location and work code, plus billing flags, planned, actual and forecast figures, and project
 * and task status. The object is a CSLA child. DataPortal.FetchChild in GetItem reaches
 * Child_Fetch, and a create through the data portal reaches Child_Create. Both run the same
 * sequence: initialize identity fields, initialize lists, load data (fetch only), then check
 * business rules. Every value lives in a CSLA managed field registered through a static
 * PropertyInfo. Fetch fills those fields with LoadProperty, and callers change them through the
 * public setters.
 */
using System;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Logging;
using FluentValidation.Results;

namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// TaskTimeEntity business object.
    /// </summary>
    [Serializable]
    public class TaskTimeEntity : CPBusinessBase<TaskTimeEntity>
    {
        #region Business Properties

        /// <summary>
        /// Maintains metadata about <see cref="TaskId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> TaskIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.TaskId);
        /// <summary>
        /// Every property in this class follows the same pattern. The getter reads the managed
        /// field through GetProperty, and the setter goes through SetProperty, so a caller's
        /// assignment runs the business rules for that property, marks the object dirty and raises
        /// change notification. The id properties use IdentityField&lt;Guid?&gt;, which Fetch fills
        /// from an id column together with one or more name columns.
        /// </summary>
        public IdentityField<Guid?> TaskId
        {
            get { return GetProperty<IdentityField<Guid?>>(TaskIdProperty); }
            set { SetProperty(TaskIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Description"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty<string>(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Unlike most neighbouring properties, this flag has no summary. It is a nullable bool, so
        /// a NULL DefaultTask column loads as null, not false.
        /// </summary>
        public static readonly PropertyInfo<bool?> DefaultTaskProperty = RegisterProperty<bool?>(p => p.DefaultTask);
        public bool? DefaultTask
        {
            get { return GetProperty<bool?>(DefaultTaskProperty); }
            set { SetProperty(DefaultTaskProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="CustomerId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> CustomerIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CustomerId);
        /// <summary>
        /// Fetch reads this id from the CustomerID column together with CName and CAlternateName.
        /// EngagementId and ProjectId are paired with their own name and alternate-name columns in
        /// the same way.
        /// </summary>
        public IdentityField<Guid?> CustomerId
        {
            get { return GetProperty<IdentityField<Guid?>>(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="EngagementId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> EngagementIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.EngagementId);
        public IdentityField<Guid?> EngagementId
        {
            get { return GetProperty<IdentityField<Guid?>>(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="ProjectId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ProjectId);
        public IdentityField<Guid?> ProjectId
        {
            get { return GetProperty<IdentityField<Guid?>>(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="WorkLocationGroupId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkLocationGroupId);
        /// <summary>
        /// The work location group, work location, work code category and work code ids each pair
        /// an id column with a single name column (WlgName, WlName, WccName, WcName), with no
        /// alternate name.
        /// </summary>
        public IdentityField<Guid?> WorkLocationGroupId
        {
            get { return GetProperty<IdentityField<Guid?>>(WorkLocationGroupIdProperty); }
            set { SetProperty(WorkLocationGroupIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="WorkLocationId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkLocationId);
        public IdentityField<Guid?> WorkLocationId
        {
            get { return GetProperty<IdentityField<Guid?>>(WorkLocationIdProperty); }
            set { SetProperty(WorkLocationIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="WorkCodeCategoryId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeCategoryIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCodeCategoryId);
        public IdentityField<Guid?> WorkCodeCategoryId
        {
            get { return GetProperty<IdentityField<Guid?>>(WorkCodeCategoryIdProperty); }
            set { SetProperty(WorkCodeCategoryIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="WorkCodeId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCodeId);
        public IdentityField<Guid?> WorkCodeId
        {
            get { return GetProperty<IdentityField<Guid?>>(WorkCodeIdProperty); }
            set { SetProperty(WorkCodeIdProperty, value); }
        }

        /// <summary>
        /// The two override flags and FedAudit are stored exactly as read. Nothing in this class
        /// acts on them or checks them against the location or work code values.
        /// </summary>
        public static readonly PropertyInfo<bool?> AllowTaLocOverrideProperty = RegisterProperty<bool?>(p => p.AllowTaLocOverride);
        public bool? AllowTaLocOverride
        {
            get { return GetProperty<bool?>(AllowTaLocOverrideProperty); }
            set { SetProperty(AllowTaLocOverrideProperty, value); }
        }

        public static readonly PropertyInfo<bool?> AllowTaWorkCodeOverrideProperty = RegisterProperty<bool?>(p => p.AllowTaWorkCodeOverride);
        public bool? AllowTaWorkCodeOverride
        {
            get { return GetProperty<bool?>(AllowTaWorkCodeOverrideProperty); }
            set { SetProperty(AllowTaWorkCodeOverrideProperty, value); }
        }

        public static readonly PropertyInfo<bool?> FedAuditProperty = RegisterProperty<bool?>(p => p.FedAudit);
        public bool? FedAudit
        {
            get { return GetProperty<bool?>(FedAuditProperty); }
            set { SetProperty(FedAuditProperty, value); }
        }

        /// <summary>
        /// For example, a row whose Billable column is NULL leaves this property as null, so code
        /// that needs a plain bool must decide how to treat null.
        /// </summary>
        public static readonly PropertyInfo<bool?> BillableProperty = RegisterProperty<bool?>(p => p.Billable);
        public bool? Billable
        {
            get { return GetProperty<bool?>(BillableProperty); }
            set { SetProperty(BillableProperty, value); }
        }

        /// <summary>
        /// Unlike the other ids, this one is a plain Guid? with no paired name, read with
        /// GetNullableGuid.
        /// </summary>
        public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(p => p.BillingOfficeId);
        public Guid? BillingOfficeId
        {
            get { return GetProperty<Guid?>(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// Remaining, planned and actual figures are kept in both hours and days as separate
        /// columns. This class never derives one from the other, so a change to RemainingHours does
        /// not update RemainingDays.
        /// </summary>
        public static readonly PropertyInfo<decimal?> RemainingHoursProperty = RegisterProperty<decimal?>(p => p.RemainingHours);
        public decimal? RemainingHours
        {
            get { return GetProperty<decimal?>(RemainingHoursProperty); }
            set { SetProperty(RemainingHoursProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> RemainingDaysProperty = RegisterProperty<decimal?>(p => p.RemainingDays);
        public decimal? RemainingDays
        {
            get { return GetProperty<decimal?>(RemainingDaysProperty); }
            set { SetProperty(RemainingDaysProperty, value); }
        }

        /// <summary>
        /// Loaded as a nullable decimal with no range check in this class. Any bounds must come
        /// from business rules or the data source.
        /// </summary>
        public static readonly PropertyInfo<decimal?> PercentCompleteProperty = RegisterProperty<decimal?>(p => p.PercentComplete);
        public decimal? PercentComplete
        {
            get { return GetProperty<decimal?>(PercentCompleteProperty); }
            set { SetProperty(PercentCompleteProperty, value); }
        }

        /// <summary>
        /// Date properties use CSLA's SmartDate rather than DateTime?, so an empty date from the
        /// reader is represented by SmartDate's own empty state, not by null.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ForecastStartProperty = RegisterProperty<SmartDate>(p => p.ForecastStart);
        public SmartDate ForecastStart
        {
            get { return GetProperty<SmartDate>(ForecastStartProperty); }
            set { SetProperty(ForecastStartProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ForecastFinishProperty = RegisterProperty<SmartDate>(p => p.ForecastFinish);
        public SmartDate ForecastFinish
        {
            get { return GetProperty<SmartDate>(ForecastFinishProperty); }
            set { SetProperty(ForecastFinishProperty, value); }
        }

        public static readonly PropertyInfo<string> ProjectTypeProperty = RegisterProperty<string>(p => p.ProjectType);
        public string ProjectType
        {
            get { return GetProperty<string>(ProjectTypeProperty); }
            set { SetProperty(ProjectTypeProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(p => p.PlannedFinish);
        public SmartDate PlannedFinish
        {
            get { return GetProperty<SmartDate>(PlannedFinishProperty); }
            set { SetProperty(PlannedFinishProperty, value); }
        }

        /// <summary>
        /// Stored as a nullable int read straight from the ViewProject column. Its values carry no
        /// meaning that this class interprets.
        /// </summary>
        public static readonly PropertyInfo<int?> ViewProjectProperty = RegisterProperty<int?>(p => p.ViewProject);
        public int? ViewProject
        {
            get { return GetProperty<int?>(ViewProjectProperty); }
            set { SetProperty(ViewProjectProperty, value); }
        }

        /// <summary>
        /// The later properties are registered with a differently named lambda parameter (c) and
        /// written with expanded getter and setter bodies. They still behave like the compact
        /// properties above.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(c => c.PlannedStart);
        public SmartDate PlannedStart
        {
            get
            {
                return GetProperty<SmartDate>(PlannedStartProperty);
            }
            set
            {
                SetProperty(PlannedStartProperty, value);
            }
        }

        public static readonly PropertyInfo<decimal?> PlannedHoursProperty = RegisterProperty<decimal?>(c => c.PlannedHours);
        public decimal? PlannedHours
        {
            get
            {
                return GetProperty<decimal?>(PlannedHoursProperty);
            }
            set
            {
                SetProperty(PlannedHoursProperty, value);
            }
        }

        public static readonly PropertyInfo<decimal?> PlannedDaysProperty = RegisterProperty<decimal?>(c => c.PlannedDays);
        public decimal? PlannedDays
        {
            get
            {
                return GetProperty<decimal?>(PlannedDaysProperty);
            }
            set
            {
                SetProperty(PlannedDaysProperty, value);
            }
        }

        /// <summary>
        /// ActualStart, ActualFinish, ActualHours and ActualDays are loaded like the planned values
        /// and are not compared with them here.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ActualStartProperty = RegisterProperty<SmartDate>(c => c.ActualStart);
        public SmartDate ActualStart
        {
            get
            {
                return GetProperty<SmartDate>(ActualStartProperty);
            }
            set
            {
                SetProperty(ActualStartProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> ActualFinishProperty = RegisterProperty<SmartDate>(c => c.ActualFinish);
        public SmartDate ActualFinish
        {
            get
            {
                return GetProperty<SmartDate>(ActualFinishProperty);
            }
            set
            {
                SetProperty(ActualFinishProperty, value);
            }
        }

        public static readonly PropertyInfo<decimal?> ActualHoursProperty = RegisterProperty<decimal?>(c => c.ActualHours);
        public decimal? ActualHours
        {
            get
            {
                return GetProperty<decimal?>(ActualHoursProperty);
            }
            set
            {
                SetProperty(ActualHoursProperty, value);
            }
        }

        public static readonly PropertyInfo<decimal?> ActualDaysProperty = RegisterProperty<decimal?>(c => c.ActualDays);
        public decimal? ActualDays
        {
            get
            {
                return GetProperty<decimal?>(ActualDaysProperty);
            }
            set
            {
                SetProperty(ActualDaysProperty, value);
            }
        }

        /// <summary>
        /// Both Type and ProjectType are read as strings from their own columns.
        /// </summary>
        public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
        public string Type
        {
            get
            {
                return GetProperty<string>(TypeProperty);
            }
            set
            {
                SetProperty(TypeProperty, value);
            }
        }

        /// <summary>
        /// This identity field is built from three columns: RequestId, RequestNum and RequestType.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> RequestIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.RequestId);
        public IdentityField<Guid?> RequestId
        {
            get { return GetProperty<IdentityField<Guid?>>(RequestIdProperty); }
            set { SetProperty(RequestIdProperty, value); }
        }

        /// <summary>
        /// This is the only property whose column is optional. Fetch loads it only when the reader
        /// has a CanBookTime column; otherwise it keeps its registered default, which is null for
        /// bool?.
        /// </summary>
        public static readonly PropertyInfo<bool?> CanBookTimeProperty = RegisterProperty<bool?>(p => p.CanBookTime);
        public bool? CanBookTime
        {
            get
            {
                return GetProperty<bool?>(CanBookTimeProperty);
            }
            set
            {
                SetProperty(CanBookTimeProperty, value);
            }
        }

        public static readonly PropertyInfo<string> ProjectStatusProperty = RegisterProperty<string>(p => p.ProjectStatus);
        public string ProjectStatus
        {
            get
            {
                return GetProperty<string>(ProjectStatusProperty);
            }
            set
            {
                SetProperty(ProjectStatusProperty, value);
            }
        }

        /// <summary>
        /// Fetch fills this from the PDeleted column, and TaskDeleted from TDeleted, so the
        /// property names differ from the column names.
        /// </summary>
        public static readonly PropertyInfo<bool?> ProjectDeletedProperty = RegisterProperty<bool?>(p => p.ProjectDeleted);
        public bool? ProjectDeleted
        {
            get
            {
                return GetProperty<bool?>(ProjectDeletedProperty);
            }
            set
            {
                SetProperty(ProjectDeletedProperty, value);
            }
        }

        public static readonly PropertyInfo<bool?> TaskDeletedProperty = RegisterProperty<bool?>(p => p.TaskDeleted);
        public bool? TaskDeleted
        {
            get
            {
                return GetProperty<bool?>(TaskDeletedProperty);
            }
            set
            {
                SetProperty(TaskDeletedProperty, value);
            }
        }

        /// <summary>
        /// TaskStatusNotRequired, TaskStatus, FirstStatus and StatusDate are loaded together at the
        /// end of Fetch. Nothing here ties the status text to the dates.
        /// </summary>
        public static readonly PropertyInfo<bool?> TaskStatusNotRequiredProperty = RegisterProperty<bool?>(p => p.TaskStatusNotRequired);
        public bool? TaskStatusNotRequired
        {
            get
            {
                return GetProperty<bool?>(TaskStatusNotRequiredProperty);
            }
            set
            {
                SetProperty(TaskStatusNotRequiredProperty, value);
            }
        }

        public static readonly PropertyInfo<string> TaskStatusProperty = RegisterProperty<string>(p => p.TaskStatus);
        public string TaskStatus
        {
            get
            {
                return GetProperty<string>(TaskStatusProperty);
            }
            set
            {
                SetProperty(TaskStatusProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> FirstStatusProperty = RegisterProperty<SmartDate>(p => p.FirstStatus);
        public SmartDate FirstStatus
        {
            get
            {
                return GetProperty<SmartDate>(FirstStatusProperty);
            }
            set
            {
                SetProperty(FirstStatusProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> StatusDateProperty = RegisterProperty<SmartDate>(p => p.StatusDate);
        public SmartDate StatusDate
        {
            get
            {
                return GetProperty<SmartDate>(StatusDateProperty);
            }
            set
            {
                SetProperty(StatusDateProperty, value);
            }
        }


        #endregion

        #region Constructor

        /// <summary>
        /// The data portal creates instances through this parameterless constructor. Setting
        /// DisableIEditableObject turns off CSLA's IEditableObject support, so data-binding edits
        /// do not take BeginEdit, CancelEdit or EndEdit snapshots of this object.
        /// </summary>
        public TaskTimeEntity()
        {
            // Use factory methods and do not use direct creation.

            this.DisableIEditableObject = true;
        }

        /// <summary>
        /// Factory method. Gets a TaskTimeEntity item from a datareader.
        /// </summary>
        internal static TaskTimeEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild creates the object and calls the Child_Fetch overload whose parameter
            // matches the reader. The reader must already be positioned on the row to load,
            // because Fetch reads columns only from the current row.
            return DataPortal.FetchChild<TaskTimeEntity>(reader);
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Called by both Child_Create and Child_Fetch. The body is empty because this object owns
        /// no child lists, but it keeps the same setup sequence as other business objects.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Initializes a new TaskTimeEntity object.
        /// </summary>
        /// <param name="criteria">Criteria.</param>
        protected void Child_Create(SingleCriteria<TaskTimeEntity, TimesheetEntity> criteria)
        {
            // The criteria argument is not read. It only lets the data portal select this create
            // overload.
            InitializeIdentityFields();
            InitializeLists();
            // Rules run once after setup, so a new object reports its broken rules from the start.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a TaskTimeEntity object from a datareader.
        /// </summary>
        /// <param name="reader">Datareader</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Identity fields are initialized before Fetch, so the values read from the row are
            // loaded on top of that initial state.
            InitializeIdentityFields();
            InitializeLists();
            // Data is loaded before CheckRules so that rules that depend on several properties see
            // the whole row instead of a partly filled object.
            this.Fetch(reader);
            // LoadProperty in Fetch bypasses rules, so this explicit check is the only point where
            // rules run during a fetch.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a TaskTimeEntity object from a datareader.
        /// </summary>
        /// <param name="reader">Datareader</param>
        private void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty sets the managed field without running rules, checking authorization or
            // marking the object dirty. The order of these loads therefore has no side effects and
            // a freshly fetched object is not dirty. Every column here except CanBookTime is read
            // unconditionally, so the result set must supply each of them.
            LoadProperty<IdentityField<Guid?>>(TaskIdProperty, reader.GetNullableIdentityField("TaskId", "TName"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(DefaultTaskProperty, reader.GetNullableBoolean("DefaultTask"));
            // ProjectId, CustomerId and EngagementId each take an id column plus a name and an
            // alternate-name column. TaskId has only TName.
            LoadProperty<IdentityField<Guid?>>(ProjectIdProperty, reader.GetNullableIdentityField("ProjectId", "PName", "PAlternateName"));
            LoadProperty<IdentityField<Guid?>>(CustomerIdProperty, reader.GetNullableIdentityField("CustomerID", "CName", "CAlternateName"));
            LoadProperty<IdentityField<Guid?>>(EngagementIdProperty, reader.GetNullableIdentityField("EngagementID", "EName", "EAlternateName"));
            LoadProperty<IdentityField<Guid?>>(WorkLocationGroupIdProperty, reader.GetNullableIdentityField("WorkLocationGroupId", "WlgName"));
            LoadProperty<IdentityField<Guid?>>(WorkLocationIdProperty, reader.GetNullableIdentityField("WorkLocationId", "WlName"));
            LoadProperty<IdentityField<Guid?>>(WorkCodeCategoryIdProperty, reader.GetNullableIdentityField("WorkCodeCategoryId", "WccName"));
            LoadProperty<IdentityField<Guid?>>(WorkCodeIdProperty, reader.GetNullableIdentityField("WorkCodeId", "WcName"));
            LoadProperty(AllowTaLocOverrideProperty, reader.GetNullableBoolean("AllowTaLocOverride"));
            LoadProperty(AllowTaWorkCodeOverrideProperty, reader.GetNullableBoolean("AllowTaWorkCodeOverride"));
            LoadProperty(FedAuditProperty, reader.GetNullableBoolean("FedAudit"));
            LoadProperty(BillableProperty, reader.GetNullableBoolean("Billable"));
            // The nullable readers turn a database NULL into null, so a missing billing office,
            // remaining figure or percentage loads as null rather than zero.
            LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
            LoadProperty(RemainingHoursProperty, reader.GetNullableDecimal("RemainingHours"));
            LoadProperty(RemainingDaysProperty, reader.GetNullableDecimal("RemainingDays"));
            LoadProperty(PercentCompleteProperty, reader.GetNullableDecimal("PercentComplete"));
            // GetSmartDate returns a SmartDate for each date column, including ForecastFinish,
            // PlannedStart, ActualStart, StatusDate and the others below.
            LoadProperty(ForecastStartProperty, reader.GetSmartDate("ForecastStart"));
            LoadProperty(ForecastFinishProperty, reader.GetSmartDate("ForecastFinish"));
            LoadProperty(ProjectTypeProperty, reader.GetString("ProjectType"));
            LoadProperty(PlannedFinishProperty, reader.GetSmartDate("PlannedFinish"));
            LoadProperty(ViewProjectProperty, reader.GetNullableInt32("ViewProject"));
            LoadProperty(PlannedStartProperty, reader.GetSmartDate("PlannedStart"));
            LoadProperty(PlannedHoursProperty, reader.GetNullableDecimal("PlannedHours"));
            LoadProperty(PlannedDaysProperty, reader.GetNullableDecimal("PlannedDays"));
            LoadProperty(ActualStartProperty, reader.GetSmartDate("ActualStart"));
            LoadProperty(ActualFinishProperty, reader.GetSmartDate("ActualFinish"));
            LoadProperty(ActualHoursProperty, reader.GetNullableDecimal("ActualHours"));
            LoadProperty(ActualDaysProperty, reader.GetNullableDecimal("ActualDays"));
            LoadProperty(TypeProperty, reader.GetString("Type"));
            LoadProperty<IdentityField<Guid?>>(RequestIdProperty, reader.GetNullableIdentityField("RequestId", "RequestNum", "RequestType"));
            // The deleted flags and status strings are loaded together from the short column names
            // PDeleted and TDeleted and the full names ProjectStatus and TaskStatus.
            LoadProperty(ProjectDeletedProperty, reader.GetNullableBoolean("PDeleted"));
            LoadProperty(ProjectStatusProperty, reader.GetString("ProjectStatus"));
            LoadProperty(TaskDeletedProperty, reader.GetNullableBoolean("TDeleted"));
            LoadProperty(TaskStatusProperty, reader.GetString("TaskStatus"));
            LoadProperty(StatusDateProperty, reader.GetSmartDate("StatusDate"));
            LoadProperty(FirstStatusProperty, reader.GetSmartDate("FirstStatus"));
            LoadProperty(TaskStatusNotRequiredProperty, reader.GetNullableBoolean("TaskStatusNotRequired"));
            // The HasColumn check lets the same loader serve queries that return CanBookTime and
            // queries that do not. Removing it would make CanBookTime required in every result
            // set.
            if (reader.HasColumn("CanBookTime"))
            {
                LoadProperty(CanBookTimeProperty, reader.GetNullableBoolean("CanBookTime"));
            }
        }

        #endregion
    }
}
