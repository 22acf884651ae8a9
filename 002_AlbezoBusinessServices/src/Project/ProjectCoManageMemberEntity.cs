/*
 * Represents one row of dbo.ProjectCoManageMember as a CSLA child object, keyed by six Guids:
 * customer, engagement, project, global workgroup, workgroup and resource. It also carries a
 * creator and two flags. A new object is created in one of two ways: with only the parent
 * project's id, or with a project, a resource id and the flags, in which case the two workgroup
 * ids are taken from ResourceInformation for that resource. Fetch fills the object from a reader
 * row that the owning list has already positioned. Insert, update and delete all run on the
 * connection and transaction handed down by the parent, and update and delete locate the row by
 * the current values of all six keys.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Linq;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// A child entity with no persistence of its own: every database call takes the parent's
    /// DbTransaction, and the constructor marks it as a child so it is saved through the owning
    /// list.
    /// </summary>
    [Serializable]
    public class ProjectCoManageMemberEntity : CPBusinessBase<ProjectCoManageMemberEntity>
    {
        #region "CPRule properties"
        /// <summary>
        /// One of the six key columns. Update and DeleteSelf put the current value in their WHERE
        /// clause, so changing it after a fetch makes those statements target a different row or
        /// none at all.
        /// </summary>
        public Guid CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        public Guid ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        public Guid GlobalWorkgroupId
        {
            get { return GetProperty(GlobalWorkgroupIdProperty); }
            set { SetProperty(GlobalWorkgroupIdProperty, value); }
        }

        public Guid WorkgroupId
        {
            get { return GetProperty(WorkgroupIdProperty); }
            set { SetProperty(WorkgroupIdProperty, value); }
        }

        /// <summary>
        /// An identity rather than a bare Guid so that Fetch can carry the resource's name columns
        /// alongside the id. Only the id's database value is ever written back.
        /// </summary>
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Fetch and both Child_Create overloads leave this untouched, and the insert stamps the
        /// column with the server's GetDate(). The value held in memory is therefore not the stored
        /// creation time.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// Overwritten in Child_Insert with the logged-in user's id just before the row is written,
        /// so any value assigned before an insert is lost.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }
        /// <summary>
        /// Written by both insert and update. On create it comes from the criteria, and on fetch
        /// from the AddBySystem column.
        /// </summary>
        public bool AddBySystem
        {
            get { return GetProperty(AddBySystemProperty); }
            set { SetProperty(AddBySystemProperty, value); }
        }

        /// <summary>
        /// Written by both insert and update. On create it comes from the criteria, and on fetch
        /// from the EditAccess column.
        /// </summary>
        public bool EditAccess
        {
            get { return GetProperty(EditAccessProperty); }
            set { SetProperty(EditAccessProperty, value); }
        }

        /// <summary>
        /// No statement in this class reads or writes this value, so it holds whatever a caller
        /// assigns.
        /// </summary>
        public string EmailAddress
        {
            get { return GetProperty(EmailAddressProperty); }
            set { SetProperty(EmailAddressProperty, value); }
        }

        #endregion

        #region "CPRule fields"
        /// <summary>
        /// Each registration ties a PropertyInfo to its property through the lambda. The public
        /// getters and setters go through GetProperty/SetProperty, while the data methods use
        /// LoadProperty/ReadProperty, which in CSLA skip the authorization and rule checks.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(p => p.EngagementId);
        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);
        public static readonly PropertyInfo<Guid> GlobalWorkgroupIdProperty = RegisterProperty<Guid>(p => p.GlobalWorkgroupId);
        public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(p => p.WorkgroupId);
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<bool> AddBySystemProperty = RegisterProperty<bool>(p => p.AddBySystem);
        public static readonly PropertyInfo<bool> EditAccessProperty = RegisterProperty<bool>(p => p.EditAccess);
        public static readonly PropertyInfo<string> EmailAddressProperty = RegisterProperty<string>(p => p.EmailAddress);

        #endregion
     

        #region " Constructors and Factory Methods "

        /// <summary>
        /// MarkAsChild means the object is saved only through its parent's child update.
        /// DisableIEditableObject switches off CSLA's data-binding begin/cancel/end edit handling
        /// for this object.
        /// </summary>
        public ProjectCoManageMemberEntity()
        {
            MarkAsChild();
            DisableIEditableObject = true;

        }

        /// <summary>
        /// Used by Fetch to allow tables with empty primary keys to initialize '
        /// their identity fields.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();

        }

        /// <summary>
        /// The reader must already be on a row. ProjectCoManageMemberEntityList calls this once per
        /// row inside its own reader.Read() loop.
        /// </summary>
        internal static ProjectCoManageMemberEntity GetProjectCoManageMemberEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectCoManageMemberEntity>(reader);
        }

        /// <summary>
        /// Used by Fetch of the List object. To fetch child data.
        /// </summary>
        /// <param name="reader">An DataReader passed down from the List object</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The identity fields are initialised first so that none of them is left unset
            // before Fetch loads them.
            InitializeReferenceTypeProperties();

            // Runs after the identity fields are initialised, so the columns that Fetch does not
            // read keep their initialised values.
            Fetch(reader);
        }

        /// <summary>
        /// Loads the object from the database.  Called by Fetch.
        /// </summary>
        /// <param name="reader">Reader containing all of the fields for this ProjectCoManageMemberEntity object.</param>
        void Fetch(CPSafeDataReader reader)
        {
            // The key columns, the resource identity and the columns written by Update are read.
            // CreatedOn and EmailAddress are left at their defaults.
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectId"));
            LoadProperty(GlobalWorkgroupIdProperty, reader.GetGuid("GlobalWorkgroupId"));
            LoadProperty(WorkgroupIdProperty, reader.GetGuid("WorkgroupId"));
            // Reads the id together with the Name, AlternateName and FullName columns, so the
            // reader must contain all four. The list's query supplies the names through its join
            // on Resources.
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName", "FullName"));
            // Only the creator's Guid is available in the row, so the identity is built without
            // name data.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(reader.GetGuid("CreatedBy")));
            LoadProperty(AddBySystemProperty, reader.GetBoolean("AddBySystem"));
            LoadProperty(EditAccessProperty, reader.GetBoolean("EditAccess"));
           
        }



        /// <summary>
        /// Child_Create called from parent ProjectCoManageMemberEntityList
        /// This code doesn't go straight to the CPData layer because this object
        /// should never be persisted by itself.
        /// </summary>
        protected void Child_Create(SingleCriteria<ProjectCoManageMemberEntity, ProjectEntity> criteria)
        {
            // Initialisation comes before LoadProperty so the identity fields exist before any
            // value is set.
            InitializeReferenceTypeProperties();

            // Only the project id is filled in. The other five keys stay at their defaults unless
            // a caller sets them before the insert.
            LoadProperty(ProjectIdProperty, criteria.Value.ProjectId);
        }

        protected void Child_Create(CriteriaCreateByXML criteria)
        {
            InitializeReferenceTypeProperties();

            // The resource's global workgroup and workgroup ids are looked up here rather than
            // passed in. This is the only place in the class where the two workgroup keys are
            // derived.
            ResourceInformation rsrcInfo = ResourceInformation.GetResourceInformation(criteria.ResourceId, null);

            // The project's customer and engagement ids are wrappers, so their inner Id Guid is
            // stored. ProjectId is already a plain Guid.
            LoadProperty(CustomerIdProperty, criteria.Project.CustomerId.Id);
            LoadProperty(EngagementIdProperty, criteria.Project.EngagementId.Id);
            LoadProperty(ProjectIdProperty, criteria.Project.ProjectId);
            LoadProperty(GlobalWorkgroupIdProperty, rsrcInfo.GlobalWorkgroupId);
            LoadProperty(WorkgroupIdProperty, rsrcInfo.WorkgroupId);
            LoadProperty(ResourceIdProperty, new IdentityField<Guid>(criteria.ResourceId));
            LoadProperty(AddBySystemProperty, criteria.AddBySystem);
            LoadProperty(EditAccessProperty, criteria.EditAccess);
        }

        /// <summary>
        /// Persists the ProjectCoManageMemberEntity object to the database.  Also causes UpdateChildren to be called.
        /// </summary>
        /// <param name="tx">Transaction object thatt must be included in the CPData layer call so that it gets enlisted in the transaction.</param>
        protected void Child_Insert(DbTransaction tx)
        {
            // The creator comes from the "LoggedInUser" entry of CSLA's GlobalContext, parsed as a
            // Guid. If the entry is missing, ToString on null throws; if it is not a Guid string,
            // the Guid constructor throws. Either way nothing is inserted.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbQL = new StringBuilder();

            sbQL.Append("INSERT INTO   dbo.ProjectCoManageMember (");
            sbQL.Append("             CustomerId ");
            sbQL.Append("            ,EngagementId ");
            sbQL.Append("            ,ProjectId ");
            sbQL.Append("            ,GlobalWorkgroupId ");
            sbQL.Append("            ,WorkgroupId ");
            sbQL.Append("            ,ResourceId ");
            sbQL.Append("            ,CreatedOn ");
            sbQL.Append("            ,CreatedBy ");
            sbQL.Append("            ,AddBySystem ");
            sbQL.Append("            ,EditAccess ");
            sbQL.Append(") VALUES (");
            sbQL.Append("             @CustomerId ");
            sbQL.Append("            ,@EngagementId ");
            sbQL.Append("            ,@ProjectId ");
            sbQL.Append("            ,@GlobalWorkgroupId ");
            sbQL.Append("            ,@WorkgroupId ");
            sbQL.Append("            ,@ResourceId ");
            // CreatedOn is taken from the database server clock, so no parameter is bound for it.
            sbQL.Append("            ,GetDate() ");
            sbQL.Append("            ,@CreatedBy ");
            sbQL.Append("            ,@AddBySystem ");
            sbQL.Append("            ,@EditAccess ");
            sbQL.Append(")");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQL.ToString()))
            {
                // Taking the connection from the transaction and attaching the transaction makes
                // this statement part of the parent's save. If the parent's transaction rolls
                // back, this insert is undone with it.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(cmd, "@GlobalWorkgroupId", DbType.Guid, ReadProperty(GlobalWorkgroupIdProperty));
                db.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                // ResourceId and CreatedBy are identities, so their DBValue is bound rather than
                // the object itself.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(cmd, "@AddBySystem", DbType.Boolean, ReadProperty(AddBySystemProperty));
                db.AddInParameter(cmd, "@EditAccess", DbType.Boolean, ReadProperty(EditAccessProperty));
                // The affected-row count is not checked. Insert errors from the database surface
                // as exceptions, which propagate to the caller that owns the transaction.
                cmd.ExecuteNonQuery();

            }

            // Update the child list (these calls won't actually have to update anything, but they call the service agent.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates the database with any changes made to the ProjectCoManageMemberEntity object.
        /// Causes UpdateChildren to be called as well.
        /// </summary>
        /// <param name="tx">The DbTransaction that should be passed to the CPUtilities.ExecuteNonQuery so that it gets enlisted in the transaction</param>
        protected void Child_Update(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbQL = new StringBuilder();

    
            // Only CreatedBy and the two flags change. The six key columns are used solely to
            // locate the row, so changing a key property cannot move a row.
            sbQL.Append("UPDATE   dbo.ProjectCoManageMember ");
            sbQL.Append("SET     CreatedBy = @CreatedBy ");
            sbQL.Append("       ,AddBySystem = @AddBySystem ");
            sbQL.Append("       ,EditAccess = @EditAccess ");
            sbQL.Append("WHERE   CustomerId = @CustomerId ");
            sbQL.Append("AND     EngagementId = @EngagementId ");
            sbQL.Append("AND     ProjectId = @ProjectId ");
            sbQL.Append("AND     GlobalWorkgroupId = @GlobalWorkgroupId ");
            sbQL.Append("AND     WorkgroupId = @WorkgroupId ");
            // If any key property no longer matches the stored row, the statement affects zero
            // rows and no error is raised.
            sbQL.Append("AND     ResourceId = @ResourceId ");

        

			// Runs on the parent's connection and transaction, the same way as the insert.
			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQL.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(cmd, "@GlobalWorkgroupId", DbType.Guid, ReadProperty(GlobalWorkgroupIdProperty));
                db.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                // Parameters are bound by name, so their order here need not match the order in
                // the SQL text.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(cmd, "@AddBySystem", DbType.Boolean, ReadProperty(AddBySystemProperty));
                db.AddInParameter(cmd, "@EditAccess", DbType.Boolean, ReadProperty(EditAccessProperty));
				// As with the insert, the number of rows updated is not checked.
				cmd.ExecuteNonQuery();

			}

			// Update the child list (these calls won't actually have to update anything, but they call the service agent.
			FieldManager.UpdateChildren(tx);
		}

        /// <summary>
        /// Deletes the ProjectCoManageMemberEntity from the database
        /// </summary>
        /// <param name="tx">The DbTransaction that should be passed to the CPUtilities.ExecuteNonQuery so that it gets enlisted in the transaction</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbQL = new StringBuilder();

            // The row is matched on all six keys. The flags and creator play no part in choosing
            // the row to delete.
            sbQL.Append("DELETE   dbo.ProjectCoManageMember ");
            sbQL.Append("WHERE   CustomerId = @CustomerId ");
            sbQL.Append("AND     EngagementId = @EngagementId ");
            sbQL.Append("AND     ProjectId = @ProjectId ");
            sbQL.Append("AND     GlobalWorkgroupId = @GlobalWorkgroupId ");
            sbQL.Append("AND     WorkgroupId = @WorkgroupId ");
            sbQL.Append("AND     ResourceId = @ResourceId ");

            // Runs on the parent's connection and transaction, so the delete commits or rolls back
            // with the rest of the parent's save.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQL.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(cmd, "@GlobalWorkgroupId", DbType.Guid, ReadProperty(GlobalWorkgroupIdProperty));
                db.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                // Unlike the insert and update, no child update follows the delete.
                cmd.ExecuteNonQuery();
            }

        }

        #endregion

		#region " Nested Classes "

		/// <summary>
		/// Criteria for this class.  Used by Create. This type of create actually gets called by the List object and passed down
		/// because the parent needs to be specified for a new object.
		/// </summary>
		[Serializable()]
        protected internal class CriteriaCreateByXML : CPCriteriaBase<CriteriaCreateByXML>
        {
            /// <summary>
            /// Holds the whole parent ProjectEntity. The CriteriaCreateByXML overload of
            /// Child_Create reads its customer, engagement and project ids from it.
            /// </summary>
            internal ProjectEntity Project
            {
                get { return ReadProperty(ProjectProperty); }
                set { LoadProperty(ProjectProperty, value); }
            }

            /// <summary>
            /// A plain Guid. Child_Create wraps it in an identity for the entity and also uses it
            /// to look up the workgroup ids.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal bool AddBySystem
            {
                get { return ReadProperty(AddBySystemProperty); }
                set { LoadProperty(AddBySystemProperty, value); }
            }

            internal bool EditAccess
            {
                get { return ReadProperty(EditAccessProperty); }
                set { LoadProperty(EditAccessProperty, value); }
            }

            /// <summary>
            /// Leaves every criteria value at its default, so a Child_Create that receives it will
            /// have no Project to read from.
            /// </summary>
            internal CriteriaCreateByXML()
            {

            }

            /// <summary>
            /// ProjectCoManageMemberEntityList calls this with its parent cast to ProjectEntity,
            /// passing the id and the Sys and Edit flags from one "A" element of its XML.
            /// </summary>
            internal CriteriaCreateByXML(
                 ProjectEntity project
                                        , Guid resourceId
                                        , bool addBySystem
                                        , bool editAccess)
            {
                Project = project;
                ResourceId = resourceId;
                AddBySystem = addBySystem;
                EditAccess = editAccess;
            }

            #region Properties

            /// <summary>
            /// These registrations belong to the criteria type and are separate from the entity's
            /// own PropertyInfo fields of the same names.
            /// </summary>
            public static readonly PropertyInfo<ProjectEntity> ProjectProperty = RegisterProperty<ProjectEntity>(c => c.Project);
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			public static readonly PropertyInfo<bool> AddBySystemProperty = RegisterProperty<bool>(c => c.AddBySystem);
			public static readonly PropertyInfo<bool> EditAccessProperty = RegisterProperty<bool>(c => c.EditAccess);

			#endregion //Properties

		}

		#endregion //Nested Classes

    }
}
