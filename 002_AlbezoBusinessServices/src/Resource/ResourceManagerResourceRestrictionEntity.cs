using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Text;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Custom businessEntity template to be used as payloads (parameters and
    /// resturn types) of service interface methods.
    /// </summary>
    [Serializable]
    public class ResourceManagerResourceRestrictionEntity : CPBusinessBase<ResourceManagerResourceRestrictionEntity>
    {
        #region Business Methods

        /// <summary>
        /// Maintains metadata about <see cref="ResourceId" />.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(p => p.ResourceId);
        /// <summary>
        /// Gets or sets the ResourceId.
        /// </summary>
        /// <value>The ResourceId.</value>
        public System.Guid ResourceId
        {
            get
            {
                return GetProperty(ResourceIdProperty);
            }
            set
            {
                SetProperty(ResourceIdProperty, value);
            }
        }

        /// <summary>
        /// Maintains metadata about <see cref="ResourceManagerId" />.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ResourceManagerIdProperty = RegisterProperty<System.Guid>(p => p.ResourceManagerId);
        /// <summary>
        /// Gets or sets the ResourceManagerId.
        /// </summary>
        /// <value>The ResourceManagerId.</value>
        public System.Guid ResourceManagerId
        {
            get
            {
                return GetProperty(ResourceManagerIdProperty);
            }
            set
            {
                SetProperty(ResourceManagerIdProperty, value);
            }
        }


        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
        }

        #endregion //Business Methods

        #region Synchronous Factory Methods
        /// <summary>
        /// Initializes a new instance of the <see cref="ResourceManagerResourceRestrictionEntity"/> class.
        /// <para>
        /// This constructor is public to support serialization.  It is not intended to be used directly. Instead, please
        /// utilize the ResourceManagerResourceRestrictionEntityList.NewItem method.
        /// </para>
        /// </summary>
        public ResourceManagerResourceRestrictionEntity()
        {
            // Disable search for matching properties to shared control properties.
            DisableIEditableObject = true;
        }

        internal static ResourceManagerResourceRestrictionEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ResourceManagerResourceRestrictionEntity>(reader);
        }


        #endregion //Synchronous Factory Methods

        #region Data Access

        /// <summary>
        /// Initializes the child lists (if any).
        /// </summary>
        protected void InitializeLists()
        {
        }


        /// <summary>
        /// Creates a new instance of the ResourceManagerResourceRestrictionEntity class 
        /// through the data portal.
        /// </summary>
        /// <remarks>
        /// Called by the parent.
        /// </remarks>
        /// <param name="criteria">The criteria containing the resource manager.</param>
        protected void Child_Create(SingleCriteria<ResourceManagerResourceRestrictionEntity, ResourceEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // The new row's manager is the parent ResourceEntity's ResourceId, so the parent
            // resource is the manager and only the resource being restricted is left for the
            // caller to set.
            LoadProperty<System.Guid>(ResourceManagerIdProperty, criteria.Value.ResourceId);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the ResourceManagerResourceRestrictionEntity class properties
        /// from the data provider.
        /// </summary>
        /// <remarks>
        /// This method is called by the child factory through the data portal.
        /// </remarks>
        /// <param name="reader">The data reader to use to load the restriction.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the restriction properties from the data reader.
        /// </summary>
        /// <param name="reader">The data reader to use to load the restriction.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            // Reads the column named ResourceManagerId here, while insert and delete write
            // RMResourceId, so the fetch query must alias that column under this name.
            LoadProperty<System.Guid>(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty<System.Guid>(ResourceManagerIdProperty, reader.GetGuid("ResourceManagerId"));
        }


        /// <summary>
        /// Persists the ResourceManagerResourceRestrictionEntity class properties to the
        /// data provider.
        /// </summary>
        /// <remarks> 
        /// This method is called by the child factory through the data portal.
        /// </remarks>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();

			var sqlCom = new StringBuilder(300);
            // Both values go in as parameters, so the SQL text is fixed and no value is spliced
            // into it.
            sqlCom.Append("INSERT INTO  [ResourceManagerResourceRestriction] (");
            sqlCom.Append("             RMResourceId ");
            sqlCom.Append("            ,ResourceId ");
            sqlCom.Append(") VALUES (");
            sqlCom.Append("             @RMResourceId ");
            sqlCom.Append("            ,@ResourceId ");
            sqlCom.Append(")");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sqlCom.ToString()))
            {
                // The command joins the caller's transaction, so this insert commits or rolls back
                // together with the rest of the parent's save.
                dbCom.Connection = tx.Connection;
                dbCom.Transaction = tx;
                db.AddInParameter(dbCom, "@RMResourceId", DbType.Guid, ReadProperty(ResourceManagerIdProperty));
                db.AddInParameter(dbCom, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                dbCom.ExecuteNonQuery();
            }
            // There are no child lists, so this only keeps the usual CSLA save pattern.
            FieldManager.UpdateChildren(tx);
            return;
        }


        /// <summary>
        /// ResourceManagerResourceRestrictionEntity instances should never be updated.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // Rows are only added or deleted; a changed ResourceId must be saved as a delete of
            // the old row plus an insert of a new one, or saving the dirty item will throw.
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }

        /// <summary>
        /// Invokes when the ResourceManagerResourceRestrictionEntity should be self deleted. 
        /// </summary>
        /// <remarks>
        /// This method is called by the parent.
        /// </remarks>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();

			var sqlCom = new StringBuilder(300);
            // The row has no key of its own, so it is found by the manager and resource pair;
            // duplicate pairs would all be deleted together, and a missing pair deletes nothing
            // without error.
            sqlCom.Append("DELETE  [ResourceManagerResourceRestriction]  ");
            sqlCom.Append("WHERE   RMResourceId = @RMResourceId ");
            sqlCom.Append("AND  ResourceId = @ResourceId ");
			
			using (var dbCom = CPUtilities.GetSqlStringCommand(db, sqlCom.ToString()))
            {
                dbCom.Connection = tx.Connection;
                dbCom.Transaction = tx;
                // These values must still be the ones loaded or inserted, since changing either
                // before delete points the WHERE clause at another row.
                db.AddInParameter(dbCom, "@RMResourceId", DbType.Guid, ReadProperty(ResourceManagerIdProperty));
                db.AddInParameter(dbCom, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                dbCom.ExecuteNonQuery();
            }
            return;
        }
        #endregion //Data Access
    }
}
