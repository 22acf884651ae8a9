/*
 * Represents one row of WorkgroupAccessResources, linking a workgroup id to a resource id, as a
 * child object whose lifetime the data portal drives. The list creates new items with the parent
 * ResourceEntity as criteria, or builds items from a reader positioned on each row. A save calls
 * Child_Insert or Child_DeleteSelf with the parent's transaction, and every command is attached to
 * that transaction's connection so the changes commit or roll back together. Updates are rejected,
 * so an item can only be added or removed.
 */
using System;
using System.Data;
using System.Text;

using Csla;
using Csla.Core;
using Csla.Data;

using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
	#region WorkgroupAccessEntity concrete Class
	/// <summary>
	/// Summary description for WorkgroupAccessEntity.
	/// </summary>
	[Serializable()]
	public class WorkgroupAccessEntity : Albezo.CommonServices.BO.CPBusinessBase<WorkgroupAccessEntity>
	{
		#region Business Methods

		#region Attributes
		/// <summary>
		/// This is the workgroup half of the link, and Child_Create does not fill it, so callers
		/// must set it before saving a new item.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> WorkgroupIdProperty = RegisterProperty<System.Guid>(p => p.WorkgroupId);
		public System.Guid WorkgroupId
		{
			get { return GetProperty<System.Guid>(WorkgroupIdProperty); }
			set { SetProperty<System.Guid>(WorkgroupIdProperty, value); }
		}

		/// <summary>
		/// This holds the owning resource's id and is copied from the parent ResourceEntity when
		/// the item is created.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> WorkgroupAccessResourceIdProperty = RegisterProperty<System.Guid>(p => p.WorkgroupAccessResourceId);
		public System.Guid WorkgroupAccessResourceId
		{
			get { return GetProperty<System.Guid>(WorkgroupAccessResourceIdProperty); }
			set { SetProperty<System.Guid>(WorkgroupAccessResourceIdProperty, value); }
		}

		#endregion Attributes

		#region Mobile Child Methods

		/// <summary>
		/// Initialize entity lists
		/// </summary>
		protected void InitializeLists()
		{
		}
        protected override void AddBusinessRules()
        {
            // Calling the base first keeps any rules the base class registers.
            base.AddBusinessRules();
            MobileList<string> lst = new MobileList<string>();
            lst.Add("99999");
        }
		/// <summary>
		/// Create a new instance of a <see cref="WorkgroupAccessEntity"/>.
		/// </summary>
		public WorkgroupAccessEntity()
		{ DisableIEditableObject = true; }
		
		/// <summary>
		/// Construct and fetch a <see cref="WorkgroupAccessEntity"/>.
		/// </summary>
		/// <param name="reader">
		/// <see cref="CPSafeDataReader"/> reader that holds the fetched values
		/// </param>
		internal static WorkgroupAccessEntity GetItem(CPSafeDataReader reader)
		{
			// The data portal calls Child_Fetch with this same reader, which the caller must
			// already have positioned on a row.
			return DataPortal.FetchChild<WorkgroupAccessEntity>(reader);
		}
		/// <summary>
		/// Load <see cref="WorkgroupAccessEntity"/> object default values.
		/// </summary>
		protected void Child_Create(SingleCriteria<WorkgroupAccessEntity, ResourceEntity> criteria)
		{
			InitializeIdentityFields();
			InitializeLists();

			// Only the resource id is seeded; WorkgroupId stays unset until the caller assigns it
			// through the property.
			LoadProperty<System.Guid>(WorkgroupAccessResourceIdProperty, criteria.Value.ResourceId);

			// Rules run after the defaults are loaded, so they validate the seeded values.
			BusinessRules.CheckRules();
		}
        /// <summary>
        /// Load a <see cref="WorkgroupAccessEntity"/>.
        /// </summary>
        /// <param name="reader">
        /// <see cref="CPSafeDataReader"/> reader that holds the fetched values
        /// </param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            // Fetch loads the values with LoadProperty, which avoids a rule check on each
            // property; the single CheckRules call afterward covers all of them.
            Fetch(reader);

            BusinessRules.CheckRules();
        }
		private void Fetch(CPSafeDataReader reader)
		{

			// The reader must expose columns named WorkgroupId and WorkgroupAccessResourceId, or
			// these reads fail.
			LoadProperty<System.Guid>(WorkgroupIdProperty, reader.GetGuid("WorkgroupId"));
			LoadProperty<System.Guid>(WorkgroupAccessResourceIdProperty, reader.GetGuid("WorkgroupAccessResourceId"));
		}
        /// <summary>
        /// Insert the new <see cref="WorkgroupAccessEntity"/>.
        /// </summary>
        /// <param name="tx">
        /// Sql Transaction to use
        /// </param>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            // The database object is only used to build the command and its parameters; the
            // command runs on the transaction's connection set below.
            SqlDatabase database = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();

			sb.Append("INSERT INTO  [WorkgroupAccessResources] (");
			sb.Append("             WorkgroupId ");
			sb.Append("            ,WorkgroupAccessResourceId ");
			sb.Append(") VALUES (");
			sb.Append("             @WorkgroupId ");
			sb.Append("            ,@WorkgroupAccessResourceId ");
			sb.Append(")");

			using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
			{
                // Binding the command to the parent's connection and transaction makes the insert
                // commit or roll back with the rest of the save.
                command.Connection = tx.Connection;
                command.Transaction = tx;

                // ReadProperty reads the stored values directly, bypassing property authorization
                // checks.
                database.AddInParameter(command, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                database.AddInParameter(command, "@WorkgroupAccessResourceId", DbType.Guid, ReadProperty(WorkgroupAccessResourceIdProperty));
                command.ExecuteNonQuery();
			}
			
			// update all children
			FieldManager.UpdateChildren(tx);
		}

        /// <summary>
        /// Update the new <see cref="WorkgroupAccessEntity"/>.
        /// </summary>
        /// <param name="tx">
        /// Sql Transaction to use
        /// </param>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // Both columns identify the link, so an existing row cannot be changed here; to change
            // a link, remove one item and add another.
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }
        /// <summary>
        /// Delete the <see cref="WorkgroupAccessEntity"/>.
        /// </summary>
        /// <param name="tx">
        /// Sql Transaction to use
        /// </param>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            // The row is matched on both ids, so only this exact link is removed.
            sb.Append("DELETE  [WorkgroupAccessResources] ");
            sb.Append("WHERE   WorkgroupId = @WorkgroupId ");
            sb.Append("AND     WorkgroupAccessResourceId = @WorkgroupAccessResourceId ");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // The delete runs inside the parent's transaction, so it rolls back if the save
                // fails.
                command.Connection = tx.Connection;
                command.Transaction = tx;

                database.AddInParameter(command, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                database.AddInParameter(command, "@WorkgroupAccessResourceId", DbType.Guid, ReadProperty(WorkgroupAccessResourceIdProperty));

                // If no row matches, zero rows are affected and nothing here reports it.
                command.ExecuteNonQuery();
            }
        }

        #endregion Mobile Child Methods

        #region Data Access
        #endregion Data Access

        #region Cascade Delete Child

        #endregion Cascade Delete Child

        #region Exists

        #endregion Exists

        #region Validation Rules

        #endregion Validation Rules

        #region Authorization Rules

        #endregion

        #endregion Business Methods
	}
	#endregion WorkgroupAccessEntity concrete Class
}
