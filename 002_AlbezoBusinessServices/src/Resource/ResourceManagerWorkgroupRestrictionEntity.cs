using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Text;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Custom businessEntity template to be used as payloads (parameters and
    /// resturn types) of service interface methods.
    /// </summary>
    [Serializable]
    public class ResourceManagerWorkgroupRestrictionEntity : CPBusinessBase<ResourceManagerWorkgroupRestrictionEntity>
    {
        #region Business Methods

        /// <summary>
        /// Maintains metadata about <see cref="WorkgroupId" />.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> WorkgroupIdProperty = RegisterProperty<System.Guid>(p => p.WorkgroupId);
        /// <summary>
        /// Gets or sets the WorkgroupId.
        /// </summary>
        /// <value>The WorkgroupId.</value>
        public System.Guid WorkgroupId
        {
            get
            {
                return GetProperty(WorkgroupIdProperty);
            }
            set
            {
                SetProperty(WorkgroupIdProperty, value);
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
        /// Initializes a new instance of the <see cref="ResourceManagerWorkgroupRestrictionEntity"/> class.
        /// <para>
        /// This constructor is public to support serialization.  It is not intended to be used directly. Instead, please
        /// utilize the ResourceManagerWorkgroupRestrictionEntityList.NewItem method.
        /// </para>
        /// </summary>
        public ResourceManagerWorkgroupRestrictionEntity()
        {
            // Disable search for matching properties to shared control properties.
            DisableIEditableObject = true;
        }

        internal static ResourceManagerWorkgroupRestrictionEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ResourceManagerWorkgroupRestrictionEntity>(reader);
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
        /// Creates a new instance of the ResourceManagerWorkgroupRestrictionEntity class 
        /// through the data portal.
        /// </summary>
        /// <remarks>
        /// Called by the parent.
        /// </remarks>
        /// <param name="criteria">The criteria containing the resource manager.</param>
        protected void Child_Create(SingleCriteria<ResourceManagerWorkgroupRestrictionEntity, ResourceEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // The parent ResourceEntity's ResourceId becomes the manager of the new row; the
            // caller still has to set WorkgroupId.
            LoadProperty(ResourceManagerIdProperty, criteria.Value.ResourceId);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the ResourceManagerWorkgroupRestrictionEntity class properties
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
            LoadProperty(WorkgroupIdProperty, reader.GetGuid("WorkgroupId"));
            // Loaded from ResourceManagerId, while the table column written on insert and delete
            // is RMResourceId, so the fetch query must supply this alias.
            LoadProperty(ResourceManagerIdProperty, reader.GetGuid("ResourceManagerId"));
        }


        /// <summary>
        /// Persists the ResourceManagerWorkgroupRestrictionEntity class properties to the
        /// data provider.
        /// </summary>
        /// <remarks> 
        /// This method is called by the child factory through the data portal.
        /// </remarks>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();
			
			var sqlCom = new StringBuilder(300);
            // Parameters carry both Guids, so the SQL text never includes values.
            sqlCom.Append("INSERT INTO  [ResourceManagerWorkgroupRestriction] (");
            sqlCom.Append("             RMResourceId ");
            sqlCom.Append("            ,WorkgroupId ");
            sqlCom.Append(") VALUES (");
            sqlCom.Append("             @RMResourceId ");
            sqlCom.Append("            ,@WorkgroupId ");
            sqlCom.Append(")");
            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sqlCom.ToString()))
            {
                // Running on the caller's connection and transaction keeps this insert inside the
                // parent's save.
                dbCom.Connection = tx.Connection;
                dbCom.Transaction = tx;
                db.AddInParameter(dbCom, "@RMResourceId", DbType.Guid, ReadProperty(ResourceManagerIdProperty));
                db.AddInParameter(dbCom, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                dbCom.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
            return;
        }


        /// <summary>
        /// ResourceManagerWorkgroupRestrictionEntity instances should never be updated.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // Rows cannot be changed in place; moving a manager to another workgroup means
            // deleting this item and adding a new one.
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }

        /// <summary>
        /// Invokes when the ResourceManagerWorkgroupRestrictionEntity should be self deleted. 
        /// </summary>
        /// <remarks>
        /// This method is called by the parent.
        /// </remarks>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();
			
			var sqlCom = new StringBuilder(300);
            // Matches on the manager and workgroup pair, which is the row's only identity here; no
            // match deletes nothing and raises no error.
            sqlCom.Append("DELETE  [ResourceManagerWorkgroupRestriction]  ");
            sqlCom.Append("WHERE   RMResourceId = @RMResourceId ");
            sqlCom.Append("AND     WorkgroupId = @WorkgroupId ");
            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sqlCom.ToString()))
            {
                dbCom.Connection = tx.Connection;
                dbCom.Transaction = tx;
                // Changing either property after loading would make this delete target a different
                // pair.
                db.AddInParameter(dbCom, "@RMResourceId", DbType.Guid, ReadProperty(ResourceManagerIdProperty));
                db.AddInParameter(dbCom, "@WorkgroupId", DbType.Guid, ReadProperty(WorkgroupIdProperty));
                dbCom.ExecuteNonQuery();
            }
            return;
        }
        #endregion //Data Access
    }
}
