/*
 * Represents one link between a project and an objective as a CSLA child object, stored as a row
 * of dbo.ProjectObjectives with a primary flag. The owning list loads items through
 * GetProjectObjectiveEntity, which goes through the data portal to Child_Fetch and then Fetch. It
 * creates new items through one of the two Child_Create overloads. On save, the data portal calls
 * Child_Insert, Child_Update or Child_DeleteSelf with the parent's DbTransaction. Each of these
 * builds a parameterized SQL statement and runs it on that transaction's connection. ProjectId
 * together with ObjectiveId identifies the row.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using DbCommand = System.Data.Common.DbCommand;
using DbTransaction = System.Data.Common.DbTransaction;
using DbType = System.Data.DbType;
using System.Text;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Project
{
    [Serializable()]
    public class ProjectObjectiveEntity : CPBusinessBase<ProjectObjectiveEntity>
    {
        #region Properties

        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);

        /// <summary>
        /// The owning project; together with ObjectiveId it forms the row key in the WHERE clauses
        /// of Child_Update and Child_DeleteSelf.
        /// </summary>
        public Guid ProjectId
        {
            get { return GetProperty<Guid>(ProjectIdProperty); }
            set { SetProperty<Guid>(ProjectIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> ObjectiveIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ObjectiveId);

        /// <summary>
        /// Fetch fills this from both the ObjectiveId and Name columns; the SQL commands write only
        /// its DBValue.
        /// </summary>
        public IdentityField<Guid> ObjectiveId
        {
            get { return GetProperty<IdentityField<Guid>>(ObjectiveIdProperty); }
            set { SetProperty<IdentityField<Guid>>(ObjectiveIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> PrimaryObjProperty = RegisterProperty<bool>(p => p.PrimaryObj);

        /// <summary>
        /// The only column Child_Update changes, so editing this flag on a fetched item is the
        /// change that save persists.
        /// </summary>
        public bool PrimaryObj
        {
            get { return GetProperty<bool>(PrimaryObjProperty); }
            set { SetProperty<bool>(PrimaryObjProperty, value); }
        }

        #endregion

        #region Constructor
        /// <summary>
        /// Marking the object as a child means it is saved through its parent list rather than on
        /// its own; IEditableObject support for data binding is turned off.
        /// </summary>
        public ProjectObjectiveEntity()
        {
            MarkAsChild();
            DisableIEditableObject = true;
        }
        #endregion


        #region Factory Methods

        /// <summary>
        /// Both Child_Create overloads call this first, before loading any property, so identity
        /// fields are set up before values are assigned.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }
        /// <summary>
        /// The reader must already be positioned on a row; the owning list calls this once per row,
        /// and FetchChild routes the call to Child_Fetch.
        /// </summary>
        internal static ProjectObjectiveEntity GetProjectObjectiveEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectObjectiveEntity>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        /// <summary>
        /// Needs the columns ProjectId, ObjectiveId, Name and PrimaryObj in the current row;
        /// LoadProperty stores the values without running rules or marking the object dirty.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty<Guid>(ProjectIdProperty, reader.GetGuid("ProjectId"));
            LoadProperty<IdentityField<Guid>>(ObjectiveIdProperty, reader.GetIdentityField("ObjectiveId", "Name"));
            LoadProperty<bool>(PrimaryObjProperty, reader.GetBoolean("PrimaryObj"));
        }

        /// <summary>
        /// Used by the list's three-argument NewProjectObjectiveItem; the IdentityField is built
        /// from the id alone, so no name is loaded for a link created this way.
        /// </summary>
        protected void Child_Create(Guid projectId,Guid objectiveId,bool primaryObj)
        {
            InitializeReferenceTypeProperties();
            LoadProperty<Guid>(ProjectIdProperty, projectId);
            LoadProperty<IdentityField<Guid>>(ObjectiveIdProperty, new IdentityField<Guid>(objectiveId));
            LoadProperty<bool>(PrimaryObjProperty, primaryObj);
        }

        /// <summary>
        /// Used by the list's parameterless NewProjectObjectiveItem; only ProjectId is copied from
        /// the parent project, and ObjectiveId and PrimaryObj keep their initial values.
        /// </summary>
        protected void Child_Create(SingleCriteria<ProjectObjectiveEntity, ProjectEntity> criteria)
        {
            InitializeReferenceTypeProperties();
            LoadProperty<Guid>(ProjectIdProperty, criteria.Value.ProjectId);
        }

        /// <summary>
        /// Runs on save for an item that is new; because the command uses the caller's transaction,
        /// the insert commits or rolls back together with the rest of the save.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append("INSERT INTO   dbo.ProjectObjectives (");
            sbQuery.Append("             ProjectId ");
            sbQuery.Append("            ,ObjectiveId ");
            sbQuery.Append("            ,PrimaryObj ");
            sbQuery.Append(") VALUES (");
            sbQuery.Append("             @ProjectId ");
            sbQuery.Append("            ,@ObjectiveId ");
            sbQuery.Append("            ,@PrimaryObj ");
            sbQuery.Append(")");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sbQuery.ToString()))
            {
                // Both the connection and the transaction are set, because the command must run on
                // the connection that owns the transaction to take part in it.
                command.Connection = tx.Connection;
                command.Transaction = tx;
                database.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty<Guid>(ProjectIdProperty));
                database.AddInParameter(command, "@ObjectiveId", DbType.Guid, ReadProperty<IdentityField<Guid>>(ObjectiveIdProperty).DBValue);
                database.AddInParameter(command, "@PrimaryObj", DbType.Boolean, ReadProperty<bool>(PrimaryObjProperty));
                command.ExecuteNonQuery();
            }
            // Passes the same transaction on to any child objects tracked by the field manager.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Runs on save for a fetched item that has changed; only PrimaryObj is written, and the
        /// row is located by the ProjectId and ObjectiveId pair.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append("UPDATE   dbo.ProjectObjectives ");
            sbQuery.Append("SET     PrimaryObj = @PrimaryObj ");
            sbQuery.Append("WHERE   ProjectId = @ProjectId ");
            sbQuery.Append("AND     ObjectiveId = @ObjectiveId ");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sbQuery.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                database.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty<Guid>(ProjectIdProperty));
                database.AddInParameter(command, "@ObjectiveId", DbType.Guid, ReadProperty<IdentityField<Guid>>(ObjectiveIdProperty).DBValue);
                database.AddInParameter(command, "@PrimaryObj", DbType.Boolean, ReadProperty<bool>(PrimaryObjProperty));
                command.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
        }


        /// <summary>
        /// Runs on save for a fetched item that was removed from the list; the row is matched by
        /// the same key pair, and no children are updated afterwards.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append("DELETE   dbo.ProjectObjectives ");
            sbQuery.Append("WHERE   ProjectId = @ProjectId ");
            sbQuery.Append("AND     ObjectiveId = @ObjectiveId ");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sbQuery.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                database.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty<Guid>(ProjectIdProperty));
                database.AddInParameter(command, "@ObjectiveId", DbType.Guid, ReadProperty<IdentityField<Guid>>(ObjectiveIdProperty).DBValue);
                command.ExecuteNonQuery();
            }
        }

        #endregion
    }
}
