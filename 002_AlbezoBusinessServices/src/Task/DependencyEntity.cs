/*
 * Models one link between a task and a predecessor task, which may sit in another project, as a
 * CSLA editable child object. An instance is built in one of two ways: Child_Create seeds it from
 * a parent TaskEntity, and Child_Fetch loads it from a data reader row. Both paths then call
 * SetupPropertyTracking before running rules, because ValidateDependencyRule compares the
 * predecessor fields against that snapshot. Insert, update and delete never touch the database
 * themselves; each one appends a dependency XML element to a node supplied by the caller. The
 * element's dbaction attribute is chosen from IsDeleted and IsNew. Rules come from loaded metadata
 * plus a fixed set: both predecessor fields required, Lag kept within ±2000, and the custom
 * dependency rule.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Csla.Rules;

namespace Albezo.BusinessServices.Task
{
    #region DependencyEntity

    /// <summary>
    /// DependencyEntity (editable child object).<br />
    /// </summary>
    [Serializable]
    public class DependencyEntity : CPBusinessBase<DependencyEntity>, IReset
    {
        #region Fields

        /// <summary>
        /// Plain field rather than a registered property, so the field manager does not track it.
        /// Child_Create gives it a fresh GUID and Fetch reads it from the row. Every serialized
        /// element carries it as dependencyid, deletes included.
        /// </summary>
        private Guid _projectTaskDependencyId;

        #endregion

        #region Accessors
        
        /// <summary>
        /// Gets the project task dependency ID.
        /// </summary>
        /// <value>
        /// The project task dependency ID.
        /// </value>
        public Guid ProjectTaskDependencyId
        {
            get { return this._projectTaskDependencyId; }
        }

        /// <summary>
        /// Gets the Project ID.
        /// </summary>
        /// <value>
        /// The project ID.
        /// </value>
        [AlbezoLocalizableField("P_110001")]
        public Guid ProjectId
        {
            // Read-only; set only through LoadProperty in Child_Create (from the parent task's
            // Project.Id) or Fetch. SerializeItem does not write it.
            get { return this.ReadProperty(ProjectIdProperty); }
        } 
        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);


        /// <summary>
        /// Gets the Task ID.
        /// </summary>
        /// <value>
        /// The task ID.
        /// </value>
        [AlbezoLocalizableField("P_110002")]
        public Guid TaskId
        {
            // Read-only; set only by Child_Create or Fetch. ValidateDependencyRule compares it
            // with PredecessorTask.Id to reject self-links and duplicates.
            get { return this.ReadProperty(TaskIdProperty); }
        }
        public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(p => p.TaskId);

        /// <summary>
        /// Gets or sets the Project ID.
        /// </summary>
        /// <value>
        /// The project ID.
        /// </value>
        [AlbezoLocalizableField("P_110009")]
        public IdentityField<Guid> PredecessorProject
        {
            get { return this.ReadProperty(PredecessorProjectProperty); }
            // SetProperty marks the object dirty and runs its rules. GuidRequiredRule applies, and
            // on a persisted dependency any change from the tracked original raises error 616.
            set { this.SetProperty(PredecessorProjectProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> PredecessorProjectProperty = RegisterProperty<IdentityField<Guid>>(p => p.PredecessorProject);

        /// <summary>
        /// Gets or sets the Task ID.
        /// </summary>
        /// <value>
        /// The task ID.
        /// </value>
        [AlbezoLocalizableField("P_110010")]
        public IdentityField<Guid> PredecessorTask
        {
            get { return this.ReadProperty(PredecessorTaskProperty); }
            // Subject to GuidRequiredRule and to ValidateDependencyRule: error 615 if it equals
            // TaskId, 617 if changed on a persisted dependency, 618 if duplicated in the task's
            // list.
            set { this.SetProperty(PredecessorTaskProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> PredecessorTaskProperty = RegisterProperty<IdentityField<Guid>>(p => p.PredecessorTask);

        /// <summary>
        /// Gets the Dependency Scope.
        /// </summary>
        /// <value>
        /// The dependency scope.
        /// </value>
        [AlbezoLocalizableField("P_110003")]
        public DependencyScope DependencyScope
        {
            get { return this.ReadProperty(DependencyScopeProperty); }
            // Fetch loads it by casting the Int16 "Type" column, and SerializeItem writes it back
            // as its integer value in the "type" attribute. New instances start as CrossProject.
            set { this.SetProperty(DependencyScopeProperty, value); }
        }
        public static readonly PropertyInfo<DependencyScope> DependencyScopeProperty = RegisterProperty<DependencyScope>(p => p.DependencyScope);

        /// <summary>
        /// Gets or sets the dependency type.
        /// </summary>
        /// <value>
        /// The dependency type.
        /// </value>
        [AlbezoLocalizableField("P_110004")]
        public DependencyType DependencyType
        {
            get { return this.ReadProperty(DependencyTypeProperty); }
            // Starts as FS from the constructor. Fetch and SerializeItem map it to and from the
            // two-letter codes FS, FF, SS and SF.
            set { this.SetProperty(DependencyTypeProperty, value); }
        }
        public static readonly PropertyInfo<DependencyType> DependencyTypeProperty = RegisterProperty<DependencyType>(p => p.DependencyType);

        /// <summary>
        /// Gets or sets the lag.
        /// </summary>
        /// <value>
        /// The lag.
        /// </value>
        [AlbezoLocalizableField("P_110011")]
        public Int32 Lag
        {
            get { return this.ReadProperty(LagProperty); }
            // Bounded by rules to -2000 through 2000 inclusive. Read from the LagTime column and
            // written as the lagtime attribute.
            set { this.SetProperty(LagProperty, value); }
        }
        public static readonly PropertyInfo<Int32> LagProperty = RegisterProperty<Int32>(p => p.Lag);

        /// <summary>
        /// Gets or sets the affected task can start any time.
        /// </summary>
        /// <value>
        /// The affected task can start any time.
        /// </value>
        [AlbezoLocalizableField("P_110006")]
        public Boolean AffectedTaskCanStartAnyTime
        {
            get { return this.ReadProperty(AffectedTaskCanStartAnyTimeProperty); }
            // Written to XML with bool.ToString, so the attribute holds "True" or "False".
            set { this.SetProperty(AffectedTaskCanStartAnyTimeProperty, value); }
        }
        public static readonly PropertyInfo<Boolean> AffectedTaskCanStartAnyTimeProperty = RegisterProperty<Boolean>(p => p.AffectedTaskCanStartAnyTime);

        /// <summary>
        /// Gets or sets the move affected task date.
        /// </summary>
        /// <value>
        /// The move affected task date.
        /// </value>
        [AlbezoLocalizableField("P_110007")]
        public Boolean MoveAffectedTaskDate
        {
            get { return this.ReadProperty(MoveAffectedTaskDateProperty); }
            // Read from the MoveAffectedTaskDate column and written as "True" or "False".
            set { this.SetProperty(MoveAffectedTaskDateProperty, value); }
        }
        public static readonly PropertyInfo<Boolean> MoveAffectedTaskDateProperty = RegisterProperty<Boolean>(p => p.MoveAffectedTaskDate);

        /// <summary>
        /// Gets or sets the send notification.
        /// </summary>
        /// <value>
        /// The send notification.
        /// </value>
        [AlbezoLocalizableField("P_110008")]
        public Boolean SendNotification
        {
            get { return this.ReadProperty(SendNotificationProperty); }
            // Read from the SendNotification column and written as "True" or "False".
            set { this.SetProperty(SendNotificationProperty, value); }
        }
        public static readonly PropertyInfo<Boolean> SendNotificationProperty = RegisterProperty<Boolean>(p => p.SendNotification);

        /// <summary>
        /// Gets or sets the created on.
        /// </summary>
        /// <value>
        /// The created on.
        /// </value>
        [AlbezoLocalizableField("P_110012")]
        public SmartDate CreatedOn
        {
            get { return this.ReadProperty(CreatedOnProperty); }
            set { this.SetProperty(CreatedOnProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>
        /// Gets or sets the created by.
        /// </summary>
        /// <value>
        /// The created by.
        /// </value>
        [AlbezoLocalizableField("P_110013")]
        public IdentityField<Guid> CreatedBy
        {
            get { return this.ReadProperty(CreatedByProperty); }
            set { this.SetProperty(CreatedByProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        #endregion

        #region Validation Rules

        /// <summary>
        /// Settings for dependcency object
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are registered first; metadata and fixed rules are then added on top.
            base.AddBusinessRules();

            // The loader is asked for a single key, and the page content and metadata it returns
            // feed AddRules.
            MobileList<string> propertyNames = new MobileList<string> { "60341" };
            var plContent = BusinessRulesLoaderCommand.Execute(propertyNames, string.Empty);
            this.AddRules(plContent.PageContent, plContent.MetaData);
        }

        /// <summary>
        /// Metadata rules are optional and skipped when no metadata came back. The fixed rules
        /// below are always registered.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            // Both predecessor identity fields must hold a non-empty GUID before the object is
            // valid.
            BusinessRules.AddRule(new GuidRequiredRule(PredecessorProjectProperty, "X-PredecessorProject", "60055", -9));
            BusinessRules.AddRule(new GuidRequiredRule(PredecessorTaskProperty, "X-PredecessorTask", "60055", -9));
            // Max and min together bound Lag: 2000 and -2000 pass, while 2001 fails this rule and
            // -2001 fails the next.
            BusinessRules.AddRule(new MaxValueRule<Int32>(LagProperty, "X-Lag", "98257", 2000));
            BusinessRules.AddRule(new MinValueRule<Int32>(LagProperty, "X-Lag", "98257", -2000));
            // Constructed with no primary property, so it runs as an object-level rule on every
            // CheckRules call.
            BusinessRules.AddRule(new ValidateDependencyRule());
        }
        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="DependencyEntity"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Csla object. Use factory methods instead.</remarks>
        public DependencyEntity()
        {
            // Use factory methods and do not use direct creation.
            MarkAsChild();

            // LoadProperty sets the value without marking the object dirty or running rules. FS
            // stays in place unless Fetch finds a recognised code.
            this.LoadProperty(DependencyTypeProperty, Task.DependencyType.FS);
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Gets the item.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns></returns>
        internal static DependencyEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild constructs the object and routes the reader to Child_Fetch.
            return DataPortal.FetchChild<DependencyEntity>(reader);
        }

        /// <summary>
        /// Initialise new instance of ProjectTaskDependencies by Task.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void Child_Create(SingleCriteria<DependencyEntity, TaskEntity> criteria)
        {
            // Runs before any property is loaded, on both the create and the fetch path.
            this.InitializeIdentityFields();
            // A fresh id is needed so the insert element has a dependencyid to send.
            this._projectTaskDependencyId = Guid.NewGuid();

            // criteria.Value is the owning task; the new dependency takes its task id and project
            // id.
            this.LoadProperty(TaskIdProperty, criteria.Value.TaskId);
            this.LoadProperty(ProjectIdProperty, criteria.Value.Project.Id);
            // New dependencies default to cross-project scope with zero lag.
            this.LoadProperty(DependencyScopeProperty, DependencyScope.CrossProject);
            this.LoadProperty(LagProperty, 0);

            // The snapshot must exist before CheckRules, since ValidateDependencyRule looks up
            // "PredecessorProject" and "PredecessorTask" in OriginalValues.
            this.SetupPropertyTracking();

            // Temporarily suppress validation rule check to avoid evaluating self dependencies using incomplete data
            TaskTreeEntity.SetBypassValidationForGrandChild<TaskEntity, DependencyEntity>(criteria.Value, this);
            // The bypass set on the line above is in effect while these rules run, so a
            // self-dependency check does not fire on the still-empty predecessor.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Selects the items.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();
            // Loading precedes tracking so that the snapshot holds the stored predecessor values.
            this.Fetch(reader);
            this.SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

       /// <summary>
       /// Maps one reader row onto the fields. For example, a DependencyType column of "SS" loads
       /// DependencyType.SS, and the Int16 Type value is cast straight to DependencyScope.
       /// </summary>
       protected void Fetch(CPSafeDataReader reader)
        {
            this._projectTaskDependencyId = reader.GetGuid("ProjectTaskDependencyId");
            this.LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectId"));
            this.LoadProperty(TaskIdProperty, reader.GetGuid("TaskId"));
            this.LoadProperty(PredecessorProjectProperty, reader.GetIdentityField("ParentProjectId", "ParentProject"));
            this.LoadProperty(PredecessorTaskProperty, reader.GetIdentityField("ParentTaskId", "ParentTask"));
            this.LoadProperty(DependencyScopeProperty, (DependencyScope)reader.GetInt16("Type"));
            this.LoadProperty(LagProperty, reader.GetInt32("LagTime"));
            this.LoadProperty(AffectedTaskCanStartAnyTimeProperty, reader.GetBoolean("AffectedTaskCanStartAnyTime"));
            this.LoadProperty(MoveAffectedTaskDateProperty, reader.GetBoolean("MoveAffectedTaskDate"));
            this.LoadProperty(SendNotificationProperty, reader.GetBoolean("SendNotification"));

            // Any code other than the four listed leaves the FS value loaded by the constructor.
            switch (reader.GetString("DependencyType"))
            {
                case "FS":
                    {
                        this.LoadProperty(DependencyTypeProperty, Task.DependencyType.FS);
                        break;
                    }
                case "FF":
                    {
                        this.LoadProperty(DependencyTypeProperty, Task.DependencyType.FF);
                        break;
                    }
                case "SS":
                    {
                        this.LoadProperty(DependencyTypeProperty, Task.DependencyType.SS);
                        break;
                    }
                case "SF":
                    {
                        this.LoadProperty(DependencyTypeProperty, Task.DependencyType.SF);
                        break;
                    }
            }
        }
        /// <summary>
        /// Updates the specified parent node.
        /// </summary>
        /// <param name="parentNode">The parent node.</param>
        protected void Child_Update(XElement parentNode)
        {
            // Insert, update and delete all share SerializeItem, which picks the dbaction from
            // IsDeleted and IsNew rather than from which method was called.
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// Inserts the specified parent node.
        /// </summary>
        /// <param name="parentNode">The parent node.</param>
        protected void Child_Insert(XElement parentNode)
        {
            // Appends an InsertFullRow element, because the object is still new at this point.
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// Children delete.
        /// </summary>
        /// <param name="parentNode">The parent node.</param>
        protected void Child_DeleteSelf(XElement parentNode)
        {
            // Appends a Remove element carrying only the dependency id.
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// Track the original instances of identityfields.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Tracks Original instances of properties.
        /// </summary>
        public void SetupPropertyTracking()
        {
            // Track the original instances of identityfields.
            this.OriginalValues = new MobileDictionary<string, IDataField>();
            // Keys must match the ones ValidateDependencyRule reads. Each entry wraps the identity
            // field value current at snapshot time.
            this.OriginalValues.Add("PredecessorProject", new Albezo.CommonServices.Shared.DataField<IdentityField<Guid>>(this.ReadProperty(PredecessorProjectProperty)));
            this.OriginalValues.Add("PredecessorTask", new Albezo.CommonServices.Shared.DataField<IdentityField<Guid>>(this.ReadProperty(PredecessorTaskProperty)));
        }

        #endregion

        #region Methods

        /// <summary>
        /// Serializes the item.
        /// </summary>
        /// <param name="parentNode">The parent node.</param>
        private void SerializeItem(XElement parentNode)
        {
            // A null parent node produces no output at all.
            if (parentNode != null)
            {
                XElement dependencyNode = null;

                // A deleted dependency needs only its id and the Remove action.
                if (this.IsDeleted)
                {
                    dependencyNode = new XElement(
                        "dependency",
                        new XAttribute("dbaction", DBActionType.Remove.ToString()),
                        new XAttribute("dependencyid", this._projectTaskDependencyId.ToString()));
                }
                else
                {
                    // Mirror of the string mapping in Fetch, turning the enum back into its
                    // two-letter code. FS is the fallback.
                    string dependencyType = "FS";
                    switch (this.ReadProperty(DependencyTypeProperty))
                    {
                        case Task.DependencyType.FS:
                            {
                                dependencyType = "FS";
                                break;
                            }
                        case Task.DependencyType.FF:
                            {
                                dependencyType = "FF";
                                break;
                            }
                        case Task.DependencyType.SS:
                            {
                                dependencyType = "SS";
                                break;
                            }
                        case Task.DependencyType.SF:
                            {
                                dependencyType = "SF";
                                break;
                            }
                    }

                    // New objects get InsertFullRow and others UpdateFullRow. Identity fields are
                    // written through DBValue, and numbers and booleans through ToString; for
                    // example, Lag of -15 becomes lagtime="-15" and a true flag becomes "True".
                    dependencyNode = new XElement(
                        "dependency",
                        new XAttribute("dbaction", this.IsNew ? DBActionType.InsertFullRow.ToString() : DBActionType.UpdateFullRow.ToString()),
                        new XAttribute("dependencyid", this._projectTaskDependencyId.ToString()),
                        new XAttribute("parentprojectid", this.ReadProperty(PredecessorProjectProperty).DBValue.ToString()),
                        new XAttribute("parenttaskid", this.ReadProperty(PredecessorTaskProperty).DBValue.ToString()),
                        new XAttribute("type", ((int)this.ReadProperty(DependencyScopeProperty)).ToString()),
                        new XAttribute("lagtime", this.ReadProperty(LagProperty).ToString()),
                        new XAttribute("affectedtaskcanstartanytime", this.ReadProperty(AffectedTaskCanStartAnyTimeProperty).ToString()),
                        new XAttribute("moveaffectedtaskdate", this.ReadProperty(MoveAffectedTaskDateProperty).ToString()),
                        new XAttribute("sendnotification", this.ReadProperty(SendNotificationProperty).ToString()),
                        new XAttribute("dependencytype", dependencyType));
                }

                if (dependencyNode != null)
                {
                    parentNode.Add(dependencyNode);
                }
            }
        }
        #endregion

        #region IReset
        
        /// <summary>
        /// Resets this instance.
        /// </summary>
        public void Reset()
        {
            // Clears the dirty state only; OriginalValues keeps its earlier snapshot.
            this.MarkClean();
        }
        #endregion

        #region ValidationRules
        /// <summary>
        /// Override validation rules in business rule.
        /// </summary>
        private class ValidateDependencyRule : CPBusinessRule
        {
            /// <summary>
            /// Runs all checks and adds one error per failure, so several errors (615–618) can
            /// appear at once.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var obj = (DependencyEntity)context.Target;

                // Unchanged objects skip all checks, so clean fetched rows are not re-validated.
                if (!obj.IsSelfDirty)
                {
                    return;
                }

                // A task may not depend on itself; this check runs for new and existing objects
                // alike.
                if (obj.TaskId == obj.PredecessorTask.Id)
                {
                    string errorMessage = "x-Task cannot be a predecessor of itself.";
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, 615));
                }

                // The immutability checks apply only to persisted rows that are not being deleted.
                if (!obj.IsNew && !obj.IsDeleted)
                {
                    // Compares the current predecessor project with the value captured by
                    // SetupPropertyTracking.
                    if (obj.PredecessorProject != (IdentityField<Guid>)obj.OriginalValues["PredecessorProject"].Value)
                    {
                        string errorMessage1 = "x-Predecessor project cannot be changed on existing dependency.";
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage1, 616));
                    }

                    // Compares the current predecessor task with the value captured by
                    // SetupPropertyTracking.
                    if (obj.PredecessorTask != (IdentityField<Guid>)obj.OriginalValues["PredecessorTask"].Value)
                    {
                        string errorMessage2 = "x-Predecessor task cannot be changed on existing dependency.";
                        context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage2, 617));
                    }
                }

                // A dependency not yet in a list has no siblings, so the uniqueness check is
                // skipped.
                if (obj.Parent == null)
                {
                    return;
                }

                // obj.Parent is the containing list and its Parent the owning TaskEntity. The
                // count includes this object, hence > 1: two entries with the same TaskId and
                // predecessor give a count of 2 and error 618.
                if (((TaskEntity)obj.Parent.Parent).DependencyItems.Where(x => x.TaskId == obj.TaskId && x.PredecessorTask.Id == obj.PredecessorTask.Id).Count() > 1)
                {
                    string errorMessage = "x-Predecessor task should be unique within the collection.";
                    context.AddErrorResult(CPUtilities.AppendCodeToMessage(errorMessage, 618));
                }
            }

            /// <summary>
            /// The null primary property makes this an object-level rule, and -9 is passed as the
            /// last base argument, as in the GuidRequiredRule registrations.
            /// </summary>
            public ValidateDependencyRule()
                : base(null, string.Empty, string.Empty, -9)
            {
            }
        }
        #endregion
    }
    #endregion
}
