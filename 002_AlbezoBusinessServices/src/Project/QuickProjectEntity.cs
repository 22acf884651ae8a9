using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using System.ComponentModel;
using System.Text;
using Albezo.BusinessServices;
using Albezo.CommonServices;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.BusinessServices.Portfolio;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Project
{
	/// <summary>
	/// QuickProjectEntity (editable).
	/// </summary>
	[Serializable]
	public class QuickProjectEntity : CPBusinessBase<QuickProjectEntity>
	{
            #region Read Only
          /// <summary>
          /// Gets the CustomerId
          /// </summary>
          public System.Guid CustomerId { get { return GetProperty(CustomerIdProperty); } }	
	
	/// <summary>
	/// Gets the EngagementId
	/// </summary>
	public System.Guid EngagementId { get { return GetProperty(EngagementIdProperty); } }  
        #endregion

		#region Properties
		/// <summary>
		/// Gets or sets the QuickProjectId.
		/// </summary>
		/// <value>The QuickProjectId.</value>
		public Guid QuickProjectId
		{
			get {
        	return GetProperty(QuickProjectIdProperty); 
			}
			set {
        	SetProperty(QuickProjectIdProperty, value); 
			}
		}
	
		/// <summary>
		/// Gets or sets the Project Name.
		/// </summary>
		/// <value>The Project Name.</value>
		public string ProjectName
		{
			get {
        	return GetProperty(ProjectNameProperty); 
			}
			set {
        	SetProperty(ProjectNameProperty, value); 
			}
		}
	
		/// <summary>
		/// Gets the Billable.
		/// </summary>
		/// <value>The Billable.</value>
		public Boolean Billable
		{
			get {
        	return GetProperty(BillableProperty); 
			}
		}
	
		/// <summary>
		/// Gets the BillingCurrency.
		/// </summary>
		/// <value>The BillingCurrency.</value>
		public string BillingCurrency
		{
			get {
        	return GetProperty(BillingCurrencyProperty); 
			}
		}
	
		/// <summary>
		/// Gets the BillingOfficeId.
		/// </summary>
		/// <value>The BillingOfficeId.</value>
		public IdentityField<Guid?> BillingOfficeId
		{
			get {
        	return GetProperty(BillingOfficeIdProperty); 
			}
		}
	
		/// <summary>
		/// Gets the BillingType.
		/// </summary>
		/// <value>The BillingType.</value>
		public IdentityField<string> BillingType
		{
			get {
        	return GetProperty(BillingTypeProperty); 
			}
		}
		
		/// <summary>
		/// Gets or sets the BCreateTaskAssignment.
		/// </summary>
		/// <value>The BCreateTaskAssignment.</value>
		public bool BCreateTaskAssignment
		{
			get {
        	return GetProperty(BCreateTaskAssignmentProperty); 
			}
			set {
        	SetProperty(BCreateTaskAssignmentProperty, value); 
			}
		}
	
		/// <summary>
		/// Gets or sets the Lcid.
		/// </summary>
		/// <value>The Lcid.</value>
		public short Lcid
		{
			get {
        	return GetProperty(LcidProperty); 
			}
			set {
        	SetProperty(LcidProperty, value); 
			}
		}
	
		/// <summary>
		/// Gets or sets the ProposedPhaseId.
		/// </summary>
		/// <value>The ProposedPhaseId.</value>
		public Guid? ProposedPhaseId
		{
			get {
        	return GetProperty(ProposedPhaseIdProperty); 
			}
			set {
        	SetProperty(ProposedPhaseIdProperty, value); 
			}
		}
	
		/// <summary>
		/// Gets the CreatedOn.
		/// </summary>
		/// <value>The CreatedOn.</value>
		public SmartDate CreatedOn
		{
			get {
        	return GetProperty(CreatedOnProperty); 
			}
		}
	
		/// <summary>
		/// Gets the CreatedBy.
		/// </summary>
		/// <value>The CreatedBy.</value>
		public IdentityField<Guid> CreatedBy
		{
			get {
        	return GetProperty(CreatedByProperty); 
			}
		}
	
		/// <summary>
		/// Gets the UpdatedOn.
		/// </summary>
		/// <value>The UpdatedOn.</value>
		public SmartDate UpdatedOn
		{
			get {
        	return GetProperty(UpdatedOnProperty); 
			}
		}
	
		/// <summary>
		/// Gets the UpdatedBy.
		/// </summary>
		/// <value>The UpdatedBy.</value>
		public IdentityField<Guid?> UpdatedBy
		{
			get {
        	return GetProperty(UpdatedByProperty); 
			}
		}
            
       
	
		/// <summary>
		/// Gets the Tasks.
		/// </summary>
		/// <value>The Tasks.</value>
		public QuickProjectTaskEntityList Tasks
		{
			get {
        	return GetProperty(TasksProperty); 
			}
		} 
		#endregion
		
	
		#region Business Methods
		public QuickProjectEntity()
		{
			// With IEditableObject disabled, data binding does not call BeginEdit/CancelEdit on
			// this entity.
			DisableIEditableObject = true;
		}
		#region Factory Methods
			   /// <summary>
			/// Factory method. Creates a new <see cref="QuickProjectEntity"/> object.
			/// </summary>
			/// <returns>A reference to the created <see cref="QuickProjectEntity"/> object.</returns>
			public static QuickProjectEntity NewQuickProject()
			{
				// This overload passes a fresh random Guid as the engagement id, which matches no
				// engagement row, so the create query finds nothing and RecordNotFoundException is
				// thrown.
				return DataPortal.Create<QuickProjectEntity>(new SingleCriteria<QuickProjectEntity, Guid>(Guid.NewGuid()));
			}
			
			/// <summary>
			/// Factory method. Creates a new <see cref="QuickProjectEntity"/> object.
			/// </summary>
			/// <returns>A reference to the created <see cref="QuickProjectEntity"/> object.</returns>
			public static QuickProjectEntity NewQuickProject(Guid EngagementId)
			{
				// The criteria value is the engagement id, not a project id; DataPortal_Create
				// reads billing details from it.
				return DataPortal.Create<QuickProjectEntity>(new SingleCriteria<QuickProjectEntity, Guid>(EngagementId));
			}

			   /// <summary>
			/// Factory method. Loads a <see cref="QuickProjectEntity"/> object, based on given parameters.
			/// </summary>
			/// <param name="id">The QuickProjectId parameter of the QuickProject to fetch.</param>
			/// <returns>A reference to the fetched <see cref="QuickProjectEntity"/> object.</returns>
			public static QuickProjectEntity GetQuickProject(Guid id)
			{
	            return DataPortal.Fetch<QuickProjectEntity>(new SingleCriteria<QuickProjectEntity, Guid>(id));
	        } 
			   /// <summary>
			/// Factory method. Deletes a <see cref="QuickProjectEntity"/> object, based on given parameters.
			/// </summary>
			/// <param name="id">The QuickProjectId of the QuickProject to delete.</param>
			public static void DeleteQuickProject(Guid id)
			{
				DataPortal.Delete<QuickProjectEntity>(new SingleCriteria<QuickProjectEntity, Guid>(id));
			}
		#endregion
		#region DataAccess
	   /// <summary> 
       /// Initializes the child lists of the <see cref="QuickProjectEntity"/> object.
        /// </summary>  
		protected void InitializeLists()
		{
		}
	   /// <summary>
		/// Creates a new <see cref="QuickProjectEntity"/> object.
		/// </summary>
		/// <param name="criteria">The factory parameters identifying the <see cref="QuickProjectEntity"/> object to create.</param>
		[RunLocal()]
		protected void DataPortal_Create(SingleCriteria<QuickProjectEntity, Guid> criteria)
		{
			// Runs locally with RunLocal, so the engagement query below runs in the client process
			// rather than on the application server.
			InitializeIdentityFields();
			InitializeLists();
			
                  // The project id is generated here on the client and later sent to
                  // CreateQuickProject as @ProjectId.
                  LoadProperty(EngagementIdProperty, criteria.Value);
            LoadProperty(QuickProjectIdProperty, Guid.NewGuid());

            // get project parent details from engagement
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            // Inner joins mean an engagement without a matching billing office or billing type
            // returns no row and is reported as not found.
            sb.Append("SELECT bo.BillingOfficeId, bo.Description as BillingOfficeName, e.CustomerId, e.Name, e.Billable, ");
            sb.Append("E.BillingType, BT.Description AS BillingTypeName, e.BillingCurrency, ");
            sb.Append("dbo.F_IsAllowLevelResourceRequest (@EngagementId3,'ENG', 'TSK') AS bTaskLevelRistrication ");
            sb.Append("FROM Engagement e WITH (NOLOCK) ");
            sb.Append("inner join BillingOffice bo WITH (NOLOCK) on e.BillingOfficeId = bo.BillingOfficeId ");
            sb.Append("inner join BillingType BT WITH (NOLOCK) on BT.Code = E.BillingType ");
            sb.Append("WHERE e.EngagementId=@EngagementId; ");

            // This second result set is never read below; only the first row of the first result
            // set is consumed.
            sb.Append("SELECT R.Name as ResourceName, R.AlternateName, B.Description as BillingRoleDescription, ");
            sb.Append("       F.Name as FunctionDescription,[dbo].[F_GetResRqStatus](pr.requestid) as CurrentStatus, ");
            sb.Append("       IsNull(pr.RequestNumber,'s') as RequestNumber,  pr.Initiatorid, ");
            sb.Append("       BO.Description AS BillingOfficeName, p.* ");
            sb.Append("FROM   ProjectedResources P  WITH (NOLOCK) ");
            sb.Append("inner join BillingRole B  WITH (NOLOCK) on P.BillingRoleId = B.BillingRoleId ");
            sb.Append("left outer join Resources R  WITH (NOLOCK) on P.ResourceId = R.ResourceId ");
            sb.Append("left outer join FunctionDescription F WITH (NOLOCK) on P.Functionid = F.Functionid ");
            sb.Append("left outer join BillingOffice BO WITH (NOLOCK) on P.BillingOfficeId = BO.BillingOfficeId ");
            sb.Append("left outer join ProjectedResourcesRequest pr WITH (NOLOCK) on p.Requestid = pr.RequestId ");
            sb.Append("where P.EngagementId = @EngagementId1 ");
            sb.Append("and P.TaskCreated = 0 and P.BillingRoleId is not null and P.EstimatedHours is not null ");
            sb.Append("and P.StartDate is not null and P.FinishDate is not null ");
            sb.Append("ORDER BY RequestNumber, ResourceName, AlternateName, BillingRoleDescription, StartDate ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // Each parameter name in the SQL text needs its own parameter even though all
                // carry the same engagement id; @EngagementId2 is added but not referenced in the
                // text.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.Value);
                db.AddInParameter(cmd, "@EngagementId1", DbType.Guid, criteria.Value);
                db.AddInParameter(cmd, "@EngagementId2", DbType.Guid, criteria.Value);
                db.AddInParameter(cmd, "@EngagementId3", DbType.Guid, criteria.Value);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first engagement row is used; any further rows are ignored.
                    if (dr.Read())
                    {
                        LoadProperty(CustomerIdProperty, dr.GetGuid("CustomerId"));
                        LoadProperty(ProjectNameProperty, dr.GetString("Name"));
                        LoadProperty(BillableProperty, dr.GetBoolean("Billable"));
                        LoadProperty(BillingCurrencyProperty, dr.GetString("BillingCurrency"));
                        LoadProperty(BillingOfficeIdProperty, dr.GetNullableIdentityField("BillingOfficeId", "BillingOfficeName"));
                        LoadProperty(BillingTypeProperty, dr.GetCodeField("BillingType", "BillingTypeName"));
                        // When the engagement restricts resource requests to task level, task
                        // assignment creation is switched off, and it is switched on otherwise.
                        if (dr.GetBoolean("bTaskLevelRistrication"))
                            LoadProperty(BCreateTaskAssignmentProperty, false);
                        else
                            LoadProperty(BCreateTaskAssignmentProperty, true);
                    }
                    else
                    {
                        //doesn't exist
                        throw new RecordNotFoundException();
                    }

                    // The task list starts empty; the caller fills it before saving.
                    LoadProperty(TasksProperty, QuickProjectTaskEntityList.NewList());

                }
            }
            
                  // Rules run after all fields are loaded so validation sees the engagement
                  // values.
                  BusinessRules.CheckRules();
		  
			
		}

	    /// <summary>
		/// Initializes a <see cref="QuickProjectEntity"/> object for the given criteria.
		/// </summary>
		/// <param name="criteria">The fetch criteria.</param>
		protected void DataPortal_Fetch(SingleCriteria<QuickProjectEntity, Guid> criteria)
		{
				InitializeIdentityFields();
			InitializeLists();
			
			
			
		BusinessRules.CheckRules();
		  
			
		}
           
	
		/// <summary>
		/// Inserts a new <see cref="QuickProjectEntity"/> object in the database.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			// Requires GlobalContext to hold "LoggedInUser" as a Guid string; a missing key throws
			// NullReferenceException and a bad string throws FormatException.
			LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()))); 

            // Totals and date range are taken over all tasks, selected or not. For hours 8 and 12
            // the planned hours are 20. Min and Max throw InvalidOperationException on an empty
            // list, so saving with no tasks fails here.
            decimal planHours = Tasks.Sum(t => Convert.ToDecimal(t.EstimatedHours));
            SmartDate minDate = Tasks.Min(t => t.StartDate);
            SmartDate maxDate = Tasks.Max(t => t.FinishDate);
            

            // With no task selected nothing is written and the insert returns quietly.
            if (Tasks.Where(t => t.Selected).Count() > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                // create a connection object to be used for the transaction
                using (SqlConnection connection = (SqlConnection)db.CreateConnection())
                {
                    // open the connection
                    connection.Open();
                    // wrap everything in a transaction
                    DbTransaction transaction = connection.BeginTransaction();
                    // The project row and the child task rows share one transaction, so any
                    // failure rolls back both.
                    try
                    {
                        using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "CreateQuickProject"))
                        {
                            // add the connection and transaction to the command object
                            cmd.Connection = connection;
                            // The command is bound to the open connection and transaction by hand;
                            // without this it would run on a separate connection, outside the
                            // rollback.
                            cmd.Transaction = transaction;
                            db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                            db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                            db.AddInParameter(cmd, "@ProjectName", DbType.String, ReadProperty(ProjectNameProperty));
                            // The creating user is passed both as manager and as acting user.
                            db.AddInParameter(cmd, "@ManagerId", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                            db.AddInParameter(cmd, "@PlannedStart", DbType.DateTime, minDate);
                            db.AddInParameter(cmd, "@PlannedFinish", DbType.DateTime,maxDate);
                            db.AddInParameter(cmd, "@PlannedHours", DbType.Decimal, planHours);
                            db.AddInParameter(cmd, "@Billable", DbType.Boolean, ReadProperty(BillableProperty));
                            db.AddInParameter(cmd, "@UserId", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                            db.AddInParameter(cmd, "@usrLCID", DbType.Int16, ReadProperty(LcidProperty));
                            db.AddInParameter(cmd, "@proposedPhaseId", DbType.Guid, ReadProperty(ProposedPhaseIdProperty));    
                            db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(QuickProjectIdProperty)); 
                            // The generated project identifier is returned through this output
                            // parameter, but it is not read back after execution.
                            db.AddOutParameter(cmd, "@ProjectIdent", DbType.Guid, 36);

                            // Must run before UpdateChildren so the project row exists when the
                            // child tasks are inserted under it.
                            cmd.ExecuteNonQuery();
                        }

                        // execute the update and any child updates using the connection
                        FieldManager.UpdateChildren(transaction);

                        // commit the transaction
                        transaction.Commit();

                    }
                    catch (Exception)
                    {
                        // rollback the transaction
                        transaction.Rollback();
                        // Rethrows after rollback so the caller still sees the original error and
                        // stack.
                        throw;
                    }
                    // close the connection object
                    connection.Close();
                }
            }

          
			
		}
		
		/// <summary>
		/// Updates in the database all changes made to the <see cref="QuickProjectEntity"/> object.
		/// </summary>
		protected override void DataPortal_Update()
		{
			// Stamps the current user the same way as insert, with the same requirement on
			// "LoggedInUser".
			LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid?(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())))); 
			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder sb = new StringBuilder();
			sb.Append("UPDATE   dbo.QuickProject ");
			// The update time comes from the database server clock, not the client, and UpdatedOn
			// is not reloaded into this object.
			sb.Append("SET     UpdatedOn = GetDate() ");
			sb.Append("       ,UpdatedBy = @UpdatedBy ");
			sb.Append("WHERE   QuickProjectId = @QuickProjectId ");

			using (SqlConnection connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				DbTransaction transaction = connection.BeginTransaction();

				try
				{
					using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
						{
							cmd.Connection = connection;
							cmd.Transaction = transaction;
						db.AddInParameter(cmd, "@QuickProjectId", DbType.Guid, ReadProperty(QuickProjectIdProperty));
						db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
						// Only the audit columns change here; all other edits reach the database
						// through the child updates that follow.
						cmd.ExecuteNonQuery();
                        
					}
					
					// execute the update and any child updates using the connection
					FieldManager.UpdateChildren(transaction);

					// commit the transaction
					transaction.Commit();
				}
				catch (Exception)
				{
					// rollback the transaction
					transaction.Rollback();
					throw;
				}
				// close the connection object
				connection.Close();
			}
          
			  
		}
		
		/// <summary>
		/// Self deletes the <see cref="QuickProjectEntity"/> object from database.
		/// </summary>
		protected override void DataPortal_DeleteSelf()
		{
			 // Delegates to the criteria delete using this object's own id.
			 DataPortal_Delete(new SingleCriteria<QuickProjectEntity, Guid>(ReadProperty(QuickProjectIdProperty)));
		}

		/// <summary>
		/// Deletes the <see cref="QuickProjectEntity"/> object from database based on given criteria.
		/// </summary>
		/// <param name="criteria">The delete criteria.</param>
		protected void DataPortal_Delete(SingleCriteria<QuickProjectEntity, Guid> criteria)
		{
		   LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid?(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));
		   SqlDatabase db = CPUtilities.CreateDatabase();

		   using (SqlConnection connection = (SqlConnection)db.CreateConnection())
		   {
                connection.Open();
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DeleteQuickProject"))
		        {
                    cmd.Connection = connection;
                    db.AddInParameter(cmd, "@QuickProjectId", DbType.Guid, criteria.Value);
                    // The acting user comes from UpdatedBy, which is stamped with the logged-in
                    // user at the start of this delete.
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);

                    // Runs without a transaction; the procedure alone decides what is removed.
                    cmd.ExecuteNonQuery();

                    // The Deleted flag is converted but not used, so a false result does not raise
                    // an error.
                    Convert.ToBoolean(db.GetParameterValue(cmd, "@Deleted"));
                }
                connection.Close();
                		   }
			 
		}
		#endregion
		#endregion
		
		#region Descriptive Field Info
			
		/// <summary>
		/// CustomerId property.
		/// </summary>
		public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
		/// <summary>
		/// EngagementId property.
		/// </summary>
		public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
		/// <summary>
		/// Gets or sets the QuickProjectId.
		/// </summary>
		/// <value>The QuickProjectId.</value>
		public static readonly PropertyInfo<Guid> QuickProjectIdProperty = RegisterProperty<Guid>(p => p.QuickProjectId);
		/// <summary>
		/// Gets or sets the ProjectName.
		/// </summary>
		/// <value>The ProjectName.</value>
		public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);
		/// <summary>
		/// Gets or sets the Billable.
		/// </summary>
		/// <value>The Billable.</value>
		public static readonly PropertyInfo<Boolean> BillableProperty = RegisterProperty<Boolean>(c => c.Billable);
		/// <summary>
		/// Gets or sets the BillingCurrency.
		/// </summary>
		/// <value>The BillingCurrency.</value>
		public static readonly PropertyInfo<string> BillingCurrencyProperty = RegisterProperty<string>(c => c.BillingCurrency);
		/// <summary>
		/// Gets or sets the BillingOfficeId.
		/// </summary>
		/// <value>The BillingOfficeId.</value>
		public static readonly PropertyInfo<IdentityField<Guid?>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BillingOfficeId);
		/// <summary>
		/// Gets or sets the BillingType.
		/// </summary>
		/// <value>The BillingType.</value>
		public static readonly PropertyInfo<IdentityField<string>> BillingTypeProperty = RegisterProperty<IdentityField<string>>(c => c.BillingType);
		/// <summary>
		/// Gets or sets the BCreateTaskAssignment.
		/// </summary>
		/// <value>The BCreateTaskAssignment.</value>
		public static readonly PropertyInfo<bool> BCreateTaskAssignmentProperty = RegisterProperty<bool>(c => c.BCreateTaskAssignment);
		/// <summary>
		/// Gets or sets the Lcid.
		/// </summary>
		/// <value>The Lcid.</value>
		public static readonly PropertyInfo<short> LcidProperty = RegisterProperty<short>(p => p.Lcid);
		/// <summary>
		/// Gets or sets the ProposedPhaseId.
		/// </summary>
		/// <value>The ProposedPhaseId.</value>
		public static readonly PropertyInfo<Guid?> ProposedPhaseIdProperty = RegisterProperty<Guid?>(c => c.ProposedPhaseId);
		/// <summary>
		/// Gets or sets the CreatedOn.
		/// </summary>
		/// <value>The CreatedOn.</value>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
		/// <summary>
		/// Gets or sets the CreatedBy.
		/// </summary>
		/// <value>The CreatedBy.</value>
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
		/// <summary>
		/// Gets or sets the UpdatedOn.
		/// </summary>
		/// <value>The UpdatedOn.</value>
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
		/// <summary>
		/// Gets or sets the UpdatedBy.
		/// </summary>
		/// <value>The UpdatedBy.</value>
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
		
		
		/// <summary>
		/// Gets or sets the Tasks.
		/// </summary>
		/// <value>The Tasks.</value>
		public static readonly PropertyInfo<QuickProjectTaskEntityList> TasksProperty = RegisterProperty<QuickProjectTaskEntityList>(p => p.Tasks);
		#endregion
	}
}
