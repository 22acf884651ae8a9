/*
 * Keeps one link between a project and a resource as a CSLA child object backed by a row of
 * dbo.ProjectAvailableTo. It is loaded from a reader row through DataPortal.FetchChild, which
 * reaches Child_Fetch and then Fetch, or created through Child_Create with the parent
 * ProjectEntity as criteria. On both paths ProjectId is copied from the parent project, not read
 * from the row. Insert, update and delete each run parameterised SQL on the caller's transaction,
 * so they commit or roll back with the parent's save.
 */
namespace Albezo.BusinessServices.Project
{
    using System;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using System.Text;
    using System.Data.Common;
    using Albezo.CommonServices.BO;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO.DataTypes;
    using System.Data;
    using Albezo.CommonServices.BO.Data;

    [Serializable()]
    public class ProjectAvailableToEntity : CPBusinessBase<ProjectAvailableToEntity>
    {
        #region " Business State"

        public Guid ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { this.SetProperty(ProjectIdProperty, value); }
        }
        /// <summary>
        /// Wraps the resource's Guid together with the name values read at fetch time; its DBValue,
        /// not the bare Id, is what every SQL parameter below sends.
        /// </summary>
        public IdentityField<System.Guid> ResourceId
        {
            get { return this.GetProperty(ResourceIdProperty); }
            set { this.SetProperty(ResourceIdProperty, value); }
        }
        #endregion

        #region " Reflection "
        /// <summary>
        /// These registrations give CSLA the keys for its managed field storage; GetProperty,
        /// SetProperty, LoadProperty and ReadProperty all go through them.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>((p) => p.ProjectId);
        public static readonly PropertyInfo<IdentityField<System.Guid>> ResourceIdProperty = RegisterProperty< IdentityField<System.Guid>>((p) => p.ResourceId);

        #endregion

        #region " Reference Properties"

        #endregion

        #region " Persistence (children) "

        #region " New (children) "

        /// <summary>
        /// Marking the object as a child means it is saved only through its parent list. Turning
        /// off IEditableObject stops data binding from running BeginEdit and CancelEdit on each
        /// item.
        /// </summary>
        public ProjectAvailableToEntity()
        {
            this.MarkAsChild();
            this.DisableIEditableObject = true;
        }

        /// <summary>
        /// Child_Create calls this before loading ProjectId, so the identity fields already exist
        /// when the new item is edited.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            this.InitializeIdentityFields();
        }

        #endregion

        #region " Get (children) "

        /// <summary>
        /// FetchChild matches the (reader, project) arguments to Child_Fetch below. The reader must
        /// already sit on a row, because the list advances it.
        /// </summary>
        internal static ProjectAvailableToEntity GetProjectAvailableToEntity(CPSafeDataReader reader, ProjectEntity project)
        {
            return DataPortal.FetchChild<ProjectAvailableToEntity>(reader, project);
        }

        protected void Child_Fetch(CPSafeDataReader reader, ProjectEntity project)
        {
            this.Fetch(reader, project);
        }

        private void Fetch(CPSafeDataReader reader, ProjectEntity project)
        {
            // ProjectId is taken from the parent, so the row does not need a ProjectId column.
            // LoadProperty sets it without marking the object dirty.
            this.LoadProperty(ProjectIdProperty, project.ProjectId);
            // Builds the identity from the current row's ResourceId, Name and AlternateName
            // columns.
            this.LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
        }

        #endregion

        #region " Add (children) "
        /// <summary>
        /// criteria.Value is the parent ProjectEntity. Its ProjectId is copied here once, and the
        /// Guid does not follow any later change on the parent.
        /// </summary>
        protected void Child_Create(SingleCriteria<ProjectAvailableToEntity, ProjectEntity> criteria)
        {
            this.InitializeReferenceTypeProperties();
            this.LoadProperty(ProjectIdProperty, criteria.Value.ProjectId);
        }

        protected void Child_Insert(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();

            sb.Append("INSERT INTO   dbo.ProjectAvailableTo (");
            sb.Append("             ProjectId ");
            sb.Append("            ,ResourceId ");
            sb.Append(") VALUES (");
            sb.Append("             @ProjectId ");
            sb.Append("            ,@ResourceId ");
            sb.Append(")");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // Binding the command to the transaction's connection puts the insert inside the
                // parent's save; a command on its own connection would sit outside that
                // transaction.
                cmd.Connection = tx.Connection; cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, this.ReadProperty<Guid>(ProjectIdProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }

            // Passes the same transaction on to any child fields this object manages.
            this.FieldManager.UpdateChildren(tx);
        }
        #endregion

        #region " Update (children) "
        protected void Child_Update(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();

            sb.Append("UPDATE   dbo.ProjectAvailableTo ");
            sb.Append("SET     ResourceId = @ResourceId ");
            sb.Append("WHERE   ProjectId = @ProjectId ");
            sb.Append("AND     ResourceId = @ResourceId ");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // Same transaction binding as in Child_Insert.
                cmd.Connection = tx.Connection; cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, this.ReadProperty<Guid>(ProjectIdProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
            this.FieldManager.UpdateChildren(tx);
        }
        #endregion

        #region " Delete (children) "
        /// <summary>
        /// Removes the single row keyed by the ProjectId and ResourceId pair. Unlike insert and
        /// update, it does not pass the transaction on to child fields.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();

            sb.Append("DELETE   dbo.ProjectAvailableTo ");
            sb.Append("WHERE   ProjectId = @ProjectId ");
            sb.Append("AND     ResourceId = @ResourceId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cmd.Connection = tx.Connection; cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, this.ReadProperty<Guid>(ProjectIdProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
        }
        #endregion

        #endregion
    }
}
