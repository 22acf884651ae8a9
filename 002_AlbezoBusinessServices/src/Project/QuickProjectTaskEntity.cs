namespace Albezo.BusinessServices.Project
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Data.SqlClient;
    using System.Text;

    using Albezo.CommonServices;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.Enumerations;

    using Csla;
    using Csla.Core;

    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

    /// <summary>
    /// Quick Project Task Entities
    /// </summary>
    [Serializable]
    public class QuickProjectTaskEntity : CPBusinessBase<QuickProjectTaskEntity>
    {
        #region Properties

        /// <summary>
        /// Whether the task is selected
        /// </summary>
        public static readonly PropertyInfo<bool> SelectedProperty = RegisterProperty<bool>(c => c.Selected);

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="QuickProjectTaskEntity"/> is selected.
        /// </summary>
        /// <value><c>true</c> if selected; otherwise, <c>false</c>.</value>
        public bool Selected
        {
            get { return this.GetProperty(SelectedProperty); }
            // SetProperty raises change notification and rechecks rules, unlike the LoadProperty
            // calls in Fetch.
            set { this.SetProperty(SelectedProperty, value); } 
        }

        /// <summary>
        /// QuickProjectTaskId
        /// </summary>
        public static readonly PropertyInfo<Guid> QuickProjectTaskIdProperty = RegisterProperty<Guid>(p => p.QuickProjectTaskId);

        /// <summary>
        /// Gets or sets the Quick Project Task ID.
        /// </summary>
        /// <value>The Quick Project Task ID.</value>
        public Guid QuickProjectTaskId
        {
            get { return this.GetProperty(QuickProjectTaskIdProperty); }
            set { this.SetProperty(QuickProjectTaskIdProperty, value); }
        }

        /// <summary>
        /// ProjectedResourceId
        /// </summary>
        public static readonly PropertyInfo<Guid> ProjectedResourceIdProperty = RegisterProperty<Guid>(c => c.ProjectedResourceId);

        /// <summary>
        /// Gets or sets the project resource id.
        /// </summary>
        /// <value>The project resource id.</value>
        public Guid ProjectedResourceId
        {
            get { return this.GetProperty(ProjectedResourceIdProperty); }
            set { this.SetProperty(ProjectedResourceIdProperty, value); }
        }

        /// <summary>
        /// TaskName
        /// </summary>
        public static readonly PropertyInfo<string> TaskNameProperty = RegisterProperty<string>(c => c.TaskName);
        /// <summary>
        /// Gets or sets the name of the task.
        /// </summary>
        /// <value>The name of the task.</value>
        public string TaskName
        {
            get { return this.GetProperty(TaskNameProperty); }
            set { this.SetProperty(TaskNameProperty, value); }
        }

        /// <summary>
        /// ResourceId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ResourceIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ResourceId);

        /// <summary>
        /// Gets or sets the resource id.
        /// </summary>
        /// <value>The resource id.</value>
        public IdentityField<Guid?> ResourceId
        {
            get { return this.GetProperty(ResourceIdProperty); }
            set { this.SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Function Id
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> FunctionIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FunctionId);

        /// <summary>
        /// Gets or sets the function id.
        /// </summary>
        /// <value>The function id.</value>
        public IdentityField<Guid?> FunctionId
        {
            get { return this.GetProperty(FunctionIdProperty); }
            set { this.SetProperty(FunctionIdProperty, value); }
        }

        /// <summary>
        /// Billing Office Id
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BillingOfficeId);

        /// <summary>
        /// Gets the billing office id.
        /// </summary>
        /// <value>The billing office id.</value>
        public IdentityField<Guid> BillingOfficeId
        {
            get { return this.GetProperty(BillingOfficeIdProperty); }
            set { this.SetProperty(BillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// BillingRoleId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> BillingRoleIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingRoleId);
        /// <summary>
        /// Gets the billing role id.
        /// </summary>
        /// <value>The billing role id.</value>
        public IdentityField<Guid?> BillingRoleId
        {
            get { return this.GetProperty(BillingRoleIdProperty); }
            set { this.SetProperty(BillingRoleIdProperty, value); }
        }

        /// <summary>
        /// EstimatedHours
        /// </summary>
        public static readonly PropertyInfo<decimal> EstimatedHoursProperty = RegisterProperty<decimal>(p => p.EstimatedHours);
        
        /// <summary>
        /// Gets or sets the estimated hours.
        /// </summary>
        /// <value>The estimated hours.</value>
        public decimal EstimatedHours
        {
            get { return this.GetProperty(EstimatedHoursProperty); }
            set { this.SetProperty(EstimatedHoursProperty, value); }
        }

        /// <summary>
        /// StartDate
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
        /// <summary>
        /// Gets or sets the start date.
        /// </summary>
        /// <value>The start date.</value>
        public SmartDate StartDate
        {
            get { return this.GetProperty(StartDateProperty); }
            set { this.SetProperty(StartDateProperty, value); }
        }

        /// <summary>
        /// FinishDate
        /// </summary>
        public static readonly PropertyInfo<SmartDate> FinishDateProperty = RegisterProperty<SmartDate>(p => p.FinishDate);
        /// <summary>
        /// Gets or sets the finish date.
        /// </summary>
        /// <value>The finish date.</value>
        public SmartDate FinishDate
        {
            get { return this.GetProperty(FinishDateProperty); }
            set { this.SetProperty(FinishDateProperty, value); }
        }

        /// <summary>
        /// Comments
        /// </summary>
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        /// <summary>
        /// Gets the comments.
        /// </summary>
        /// <value>The comments.</value>
        public string Comments
        {
            get { return this.GetProperty(CommentsProperty); }
            set { this.SetProperty(CommentsProperty, value); }
        }

        /// <summary>
        /// Capital
        /// </summary>
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);
        /// <summary>
        /// Gets the capital.
        /// </summary>
        /// <value><c>true</c> if capital; otherwise, <c>false</c>.</value>
        public bool Capital
        {
            get { return this.GetProperty(CapitalProperty); }
            set { this.SetProperty(CapitalProperty, value); }
        }

        /// <summary>
        /// Index
        /// </summary>
        public static readonly PropertyInfo<int?> IndexProperty = RegisterProperty<int?>(c => c.Index);
        /// <summary>
        /// Gets or sets the index.
        /// </summary>
        /// <value>The index.</value>
        public int? Index
        {
            get { return this.GetProperty(IndexProperty); }
            set { this.SetProperty(IndexProperty, value); }
        }

        /// <summary>
        /// CreatedOn
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets when this item was created.
        /// </summary>
        /// <value>The created on.</value>
        public SmartDate CreatedOn
        {
            // This property is read-only. It is set only through LoadProperty, and no shown code
            // loads it.
            get { return this.GetProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// CreatedBy
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets the ID of user that created this record.
        /// </summary>
        /// <value>The created by.</value>
        public IdentityField<Guid> CreatedBy
        {
            // This property is read-only. It is filled from LoggedInUser when the entity is saved.
            get { return this.GetProperty(CreatedByProperty); }
        }

        /// <summary>
        /// UpdatedOn
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// Gets when this record was last updated.
        /// </summary>
        /// <value>The updated on.</value>
        public SmartDate UpdatedOn
        {
            get { return this.GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// UpdatedBy
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets the ID of user that updated this record.
        /// </summary>
        /// <value>The updated by.</value>
        public IdentityField<Guid?> UpdatedBy
        {
            // This property is read-only. It is filled from LoggedInUser when the entity is saved.
            get { return this.GetProperty(UpdatedByProperty); }
        }
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="QuickProjectTaskEntity" /> class.
        /// </summary>
        public QuickProjectTaskEntity()
        {
            // Turning off IEditableObject stops data binding from starting and cancelling edits on
            // this row. Ticking the check box then changes the value directly.
            this.DisableIEditableObject = true;
        }

        /// <summary>
        /// Fetch a single QuickProject Task item
        /// </summary>
        /// <param name="reader">The fetched datareader</param>
        /// <returns>The QuickProjectTaskEntity item</returns>
        internal static QuickProjectTaskEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild routes to Child_Fetch, which marks the object as existing, so a later
            // save calls Child_Update rather than Child_Insert.
            return DataPortal.FetchChild<QuickProjectTaskEntity>(reader);
        }

        #region Fetch
        /// <summary>
        /// Initializes the lists.
        /// </summary>
        protected void InitializeLists()
        {
            // No nested lists.
        }

        /// <summary>
        /// Create a new QuickProject Task
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<QuickProjectTaskEntity, QuickProjectEntity> criteria)
        {                          
            // Identity fields are initialized before rules run so that the rules never see them
            // unset.
            InitializeIdentityFields();
            this.InitializeLists();
            
            // Rules are checked at once so that validity is known before any user edit.
            this.BusinessRules.CheckRules();
        } 

        /// <summary>
        /// Create a new QuickProject Task from a reader
        /// </summary>
        /// <param name="reader">The reader.</param>
        [RunLocal]
        protected void Child_Create(CPSafeDataReader reader)
        {
            // Identity fields are initialized before Fetch loads values over them.
            this.InitializeIdentityFields();
            this.InitializeLists();

            // This loads the same data as Child_Fetch, but the object stays new, so a save goes
            // through Child_Insert.
            this.Fetch(reader);
            this.BusinessRules.CheckRules();
        } 

        /// <summary>
        /// Fetch a QuickProject Task from a reader
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();
            this.InitializeLists();

            this.Fetch(reader);
            // Rules are run after loading because LoadProperty does not trigger them.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Gets the task data.
        /// </summary>
        /// <param name="reader">The reader.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            // A fresh GUID is generated on every load rather than read from the row, so loading
            // the same planned-resource row twice gives two different task ids. This value is what
            // is later sent as @TaskId.
            LoadProperty(QuickProjectTaskIdProperty, Guid.NewGuid());
            LoadProperty(ProjectedResourceIdProperty, reader.GetGuid("ProjectedResourceId"));
            // The task name comes from the BillingRoleDescription column, the same column that
            // supplies the display text of BillingRoleId below. A row's task is therefore named
            // after its billing role.
            LoadProperty(TaskNameProperty, reader.GetString("BillingRoleDescription"));
            // ResourceId may be null. Its display text is built from ResourceName and
            // AlternateName.
            LoadProperty(ResourceIdProperty, reader.GetNullableIdentityField("ResourceId", "ResourceName", "AlternateName"));
            LoadProperty(FunctionIdProperty, reader.GetNullableIdentityField("FunctionId", "FunctionDescription"));
            // BillingOfficeId is not nullable, so the row is expected to carry a billing office.
            LoadProperty(BillingOfficeIdProperty, reader.GetIdentityField("BillingOfficeId", "BillingOfficeName"));
            LoadProperty(BillingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRoleDescription"));
            // EstimatedHours, StartDate and FinishDate are copied as planned on the resource row
            // and become the task's planned hours and dates.
            LoadProperty(EstimatedHoursProperty, reader.GetDecimal("EstimatedHours"));
            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(FinishDateProperty, reader.GetSmartDate("FinishDate"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
        }
        #endregion

        #region Inserts, Updates 
        /// <summary>
        /// Inserts a new Quick Project Task (in DB)
        /// </summary>
        /// <param name="tx">The transaction</param>
        protected void Child_Insert(DbTransaction tx)
        {
            // LoggedInUser must hold a GUID string. A missing entry or a non-GUID value throws
            // here, before the Selected check, so this happens even for unselected rows.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));             

            // Only create a task on insert if it is selected
            if (this.ReadProperty(SelectedProperty))
            {
                // The parent chain is cast twice. The entity must sit in a
                // QuickProjectTaskEntityList whose parent is a QuickProjectEntity, or the cast
                // throws before any database work starts.
                QuickProjectEntity quickProject = (QuickProjectEntity)((QuickProjectTaskEntityList)this.Parent).Parent;

                // Check if this is a fixed fee project
                bool fixedFeeProject = false;

                SqlDatabase database = CPUtilities.CreateDatabase();
                StringBuilder stringCommand = new StringBuilder();
                // Any returned row means the engagement is billed at a fixed fee. No row,
                // including an unknown EngagementId, leaves fixedFeeProject false.
                stringCommand.Append("SELECT Top 1 1 FROM Engagement WHERE EngagementId=@EngagementId and BillingType = 'F'");
                DbCommand sqlCommand = CPUtilities.GetSqlStringCommand(database, stringCommand.ToString());

                database.AddInParameter(sqlCommand, "@EngagementId", DbType.Guid, quickProject.EngagementId);

                // This lookup runs through the database object's own connection, not through tx.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    sqlCommand.Dispose();

                    // Only the existence of a row matters. The selected constant is never read.
                    if (reader.Read())
                    {
                        fixedFeeProject = true;
                    }
                }

                try
                {
                    using (sqlCommand = CPUtilities.GetStoredProcCommand(database, "CreateQuickTask"))
                    {
                        // Binding the command to the caller's connection and transaction makes the
                        // task creation commit or roll back together with the rest of the quick
                        // project save.
                        sqlCommand.Connection = tx.Connection;
                        sqlCommand.Transaction = tx;
                        database.AddInParameter(sqlCommand, "@CustomerId", DbType.Guid, quickProject.CustomerId);
                        database.AddInParameter(sqlCommand, "@EngagementId", DbType.Guid, quickProject.EngagementId);
                        database.AddInParameter(sqlCommand, "@ProjectId", DbType.Guid, quickProject.QuickProjectId);
                        // TaskId is the GUID generated in Fetch, not a value from the database.
                        database.AddInParameter(sqlCommand, "@TaskId", DbType.Guid, this.ReadProperty(QuickProjectTaskIdProperty));
                        database.AddInParameter(sqlCommand, "@TaskName", DbType.String, this.ReadProperty(TaskNameProperty));
                        // SmartDate values are passed through DBValue so that an empty date reaches
                        // the procedure as a database null.
                        database.AddInParameter(sqlCommand, "@PlannedStart", DbType.DateTime, this.ReadProperty(StartDateProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@PlannedFinish", DbType.DateTime, this.ReadProperty(FinishDateProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@PlannedHours", DbType.Decimal, this.ReadProperty(EstimatedHoursProperty));
                        database.AddInParameter(sqlCommand, "@Billable", DbType.Boolean, quickProject.Billable);
                        // DBValue is used for the nullable identity fields so that an empty
                        // resource, role or function reaches the procedure as a database null.
                        database.AddInParameter(sqlCommand, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@BillingRoleId", DbType.Guid, this.ReadProperty(BillingRoleIdProperty).DBValue);
                        // UserId is taken from CreatedBy, which was loaded from LoggedInUser at
                        // the top of this method.
                        database.AddInParameter(sqlCommand, "@UserId", DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@ProjectedResourceID", DbType.Guid, this.ReadProperty(ProjectedResourceIdProperty));
                        database.AddInParameter(sqlCommand, "@Comments", DbType.String, this.ReadProperty(CommentsProperty));
                        // For a null Index, Nullable<int>.ToString() yields an empty string and
                        // @WBSOrder receives null. For Index 3, @WBS is "3" and @WBSOrder is 3.
                        database.AddInParameter(sqlCommand, "@WBS", DbType.String, this.ReadProperty(IndexProperty).ToString());
                        database.AddInParameter(sqlCommand, "@WBSOrder", DbType.Int32, this.ReadProperty(IndexProperty));
                        database.AddInParameter(sqlCommand, "@usrLCID", DbType.Int16, quickProject.Lcid);
                        database.AddInParameter(sqlCommand, "@FunctionID", DbType.Guid, this.ReadProperty(FunctionIdProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@Capital", DbType.Boolean, this.ReadProperty(CapitalProperty));
                                                
                        // Quick Project session variables
                        database.AddInParameter(sqlCommand, "@SessionRequest", DbType.Guid, Guid.NewGuid());
                        // The fixed-fee flag comes from the engagement lookup above, not from the
                        // quick project entity.
                        database.AddInParameter(sqlCommand, "@FixedFee", DbType.Boolean, fixedFeeProject);
                        database.AddInParameter(sqlCommand, "@bCreateTaskAssignment", DbType.Boolean, quickProject.BCreateTaskAssignment);
                        // "Language" must be present in GlobalContext, or ToString() on the
                        // missing entry throws.
                        database.AddInParameter(sqlCommand, "@LangId", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                        // The profile comparison ignores case: "itd" and "ITD" both set @ITD to
                        // true.
                        database.AddInParameter(sqlCommand, "@ITD", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));

                        sqlCommand.ExecuteNonQuery();
                    }
                }
                catch (Exception)
                {
                   // A bare throw keeps the original stack trace of the database exception.
                   throw;
                }

                // Children are saved with the same transaction, after the task row has been
                // created.
                FieldManager.UpdateChildren(tx);
            }
        }

        /// <summary>
        /// Updates the current QuickProject (in DB) immediatly
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            // LoggedInUser must hold a GUID string. A missing entry or a non-GUID value throws
            // here, before the Selected check, so this happens even for unselected rows.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // Only create a task on insert if it is selected
            if (this.ReadProperty(SelectedProperty))
            {
                // The parent chain is cast twice. The entity must sit in a
                // QuickProjectTaskEntityList whose parent is a QuickProjectEntity, or the cast
                // throws.
                QuickProjectEntity quickProject = (QuickProjectEntity)((QuickProjectTaskEntityList)this.Parent).Parent;

                // Check if this is a fixed fee project
                bool fixedFeeProject = false;

                SqlDatabase database = CPUtilities.CreateDatabase();
                StringBuilder stringCommand = new StringBuilder();
                // Any returned row means the engagement is billed at a fixed fee. No row leaves
                // fixedFeeProject false.
                stringCommand.Append("SELECT Top 1 1 FROM Engagement WHERE EngagementId=@EngagementId and BillingType = 'F'");
                DbCommand sqlCommand = CPUtilities.GetSqlStringCommand(database, stringCommand.ToString());

                database.AddInParameter(sqlCommand, "@EngagementId", DbType.Guid, quickProject.EngagementId);

                // This lookup runs through the database object's own connection, not through tx.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(sqlCommand)))
                {
                    sqlCommand.Dispose();

                    if (reader.Read())
                    {
                        fixedFeeProject = true;
                    }
                }

                try
                {
                    using (sqlCommand = CPUtilities.GetStoredProcCommand(database, "CreateQuickTask"))
                    {
                        // Binding to the caller's connection and transaction keeps the task
                        // creation inside the save's transaction.
                        sqlCommand.Connection = tx.Connection;
                        sqlCommand.Transaction = tx;
                        database.AddInParameter(sqlCommand, "@CustomerId", DbType.Guid, quickProject.CustomerId);
                        database.AddInParameter(sqlCommand, "@EngagementId", DbType.Guid, quickProject.EngagementId);
                        database.AddInParameter(sqlCommand, "@ProjectId", DbType.Guid, quickProject.QuickProjectId);
                        database.AddInParameter(sqlCommand, "@TaskId", DbType.Guid, this.ReadProperty(QuickProjectTaskIdProperty));
                        database.AddInParameter(sqlCommand, "@TaskName", DbType.String, this.ReadProperty(TaskNameProperty));
                        database.AddInParameter(sqlCommand, "@PlannedStart", DbType.DateTime, this.ReadProperty(StartDateProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@PlannedFinish", DbType.DateTime, this.ReadProperty(FinishDateProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@PlannedHours", DbType.Decimal, this.ReadProperty(EstimatedHoursProperty));
                        database.AddInParameter(sqlCommand, "@Billable", DbType.Boolean, quickProject.Billable);
                        database.AddInParameter(sqlCommand, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@BillingRoleId", DbType.Guid, this.ReadProperty(BillingRoleIdProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@UserId", DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@ProjectedResourceID", DbType.Guid, this.ReadProperty(ProjectedResourceIdProperty));
                        database.AddInParameter(sqlCommand, "@Comments", DbType.String, this.ReadProperty(CommentsProperty));
                        // A null Index gives an empty @WBS and a null @WBSOrder. Index 3 gives "3"
                        // and 3.
                        database.AddInParameter(sqlCommand, "@WBS", DbType.String, this.ReadProperty(IndexProperty).ToString());
                        database.AddInParameter(sqlCommand, "@WBSOrder", DbType.Int32, this.ReadProperty(IndexProperty));
                        database.AddInParameter(sqlCommand, "@usrLCID", DbType.Int16, quickProject.Lcid);
                        database.AddInParameter(sqlCommand, "@FunctionID", DbType.Guid, this.ReadProperty(FunctionIdProperty).DBValue);
                        database.AddInParameter(sqlCommand, "@Capital", DbType.Boolean, this.ReadProperty(CapitalProperty));
                                                
                        // Quick Project session variables
                        database.AddInParameter(sqlCommand, "@SessionRequest", DbType.Guid, Guid.NewGuid());
                        database.AddInParameter(sqlCommand, "@FixedFee", DbType.Boolean, fixedFeeProject);
                        database.AddInParameter(sqlCommand, "@bCreateTaskAssignment", DbType.Boolean, quickProject.BCreateTaskAssignment);
                        // "Language" must be present in GlobalContext, or ToString() throws.
                        database.AddInParameter(sqlCommand, "@LangId", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                        // The profile comparison ignores case, so "itd" counts as ITD.
                        database.AddInParameter(sqlCommand, "@ITD", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));

                        sqlCommand.ExecuteNonQuery();
                    }
                }
                catch (Exception)
                {
                   // A bare throw keeps the original stack trace.
                   throw;
                }

                // Children are saved with the same transaction, after the task row exists.
                FieldManager.UpdateChildren(tx);
            }
        }

        /// <summary>
        /// Do Nothing in a child
        /// </summary>
        /// <param name="tx">The transaction</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {           
            //Does nothing for a check box
        }
        #endregion        
    }
}
