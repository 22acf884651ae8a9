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
    public class BillingOfficeAccessEntity : CPBusinessBase<BillingOfficeAccessEntity>
    {
        #region Business Methods

        /// <summary>
        /// Maintains metadata about <see cref="BillingOfficeId" />.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(p => p.BillingOfficeId);
        /// <summary>
        /// Gets or sets the BillingOfficeId.
        /// </summary>
        /// <value>The BillingOfficeId.</value>
        public System.Guid BillingOfficeId
        {
            get
            {
                return GetProperty(BillingOfficeIdProperty);
            }
            set
            {
                SetProperty(BillingOfficeIdProperty, value);
            }
        }

        /// <summary>
        /// Maintains metadata about <see cref="AccessResourceID" />.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> AccessResourceIDProperty = RegisterProperty<System.Guid>(p => p.AccessResourceID);
        /// <summary>
        /// Gets or sets the AccessResourceID.
        /// </summary>
        /// <value>The AccessResourceID.</value>
        public System.Guid AccessResourceID
        {
            get
            {
                return GetProperty(AccessResourceIDProperty);
            }
            set
            {
                SetProperty(AccessResourceIDProperty, value);
            }
        }

        #endregion //Business Methods

        #region Synchronous Factory Methods
        /// <summary>
        /// Initializes a new instance of the <see cref="BillingOfficeAccessEntity"/> class.
        /// <para>
        /// This constructor is public to support serialization.  It is not intended to be used directly. Instead, please
        /// utilize the BillingOfficeAccessEntityList.NewItem method.
        /// </para>
        /// </summary>
        public BillingOfficeAccessEntity()
        {
            // Disable search for matching properties to shared control properties.
            DisableIEditableObject = true;
        }

        internal static BillingOfficeAccessEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<BillingOfficeAccessEntity>(reader);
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
        /// Creates a new instance of the BillingOfficeAccessEntity class 
        /// through the data portal.
        /// </summary>
        /// <remarks>
        /// Called by the parent.
        /// </remarks>
        /// <param name="criteria">The criteria containing the resource that is given access.</param>
        [RunLocal]
        protected void Child_Create(SingleCriteria<BillingOfficeAccessEntity, ResourceEntity> criteria)
        {
            // The BillingOfficeAccessEntity table the row goes to, BatchFunctionAccessResources,
            // is named differently from the class.
            InitializeIdentityFields();
            InitializeLists();
            // The parent ResourceEntity is the resource given access; the caller must still set
            // BillingOfficeId.
            LoadProperty(AccessResourceIDProperty, criteria.Value.ResourceId);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the BillingOfficeAccessEntity class properties
        /// from the data provider.
        /// </summary>
        /// <remarks>
        /// This method is called by the child factory through the data portal.
        /// </remarks>       
        /// <param name="reader">The data reader to use to load the access entry.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the access entry properties from the data reader.
        /// </summary>
        /// <param name="reader">The data reader to use to load the access entry.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
            // Column names here match those written on insert and delete, so no alias is needed in
            // the fetch query.
            LoadProperty(AccessResourceIDProperty, reader.GetGuid("AccessResourceID"));
        }


        /// <summary>
        /// Persists the BillingOfficeAccessEntity class properties to the
        /// data provider.
        /// </summary>
        /// <remarks> 
        /// This method is called by the child factory through the data portal.
        /// </remarks>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();
			
			var sqlCom = new StringBuilder();
            // The target table name differs from the class name; the billing office and resource
            // Guids are passed as parameters.
            sqlCom.Append("INSERT INTO  [BatchFunctionAccessResources] (");
            sqlCom.Append("             BillingOfficeId ");
            sqlCom.Append("            ,AccessResourceID ");
            sqlCom.Append(") VALUES (");
            sqlCom.Append("             @BillingOfficeId ");
            sqlCom.Append("            ,@AccessResourceID ");
            sqlCom.Append(")");
            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sqlCom.ToString()))
            {
                // Joins the caller's transaction, so the insert is undone if the parent's save
                // fails.
                dbCom.Connection = tx.Connection;
                dbCom.Transaction = tx;
                db.AddInParameter(dbCom, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty));
                db.AddInParameter(dbCom, "@AccessResourceID", DbType.Guid, ReadProperty(AccessResourceIDProperty));
                dbCom.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
            return;
        }


        /// <summary>
        /// BillingOfficeAccessEntity instances should never be updated.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // Access rows are only added or deleted; saving a changed item throws, so changes must
            // be made by removing and re-adding.
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }

        /// <summary>
        /// Invokes when the BillingOfficeAccessEntity should be self deleted. 
        /// </summary>
        /// <remarks>
        /// This method is called by the parent.
        /// </remarks>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();
			
			var sqlCom = new StringBuilder();
            // The billing office and resource pair identifies the row; duplicate pairs are removed
            // together and a missing pair is not an error.
            sqlCom.Append("DELETE  [BatchFunctionAccessResources] ");
            sqlCom.Append("WHERE   BillingOfficeId = @BillingOfficeId ");
            sqlCom.Append("AND     AccessResourceID = @AccessResourceID ");
            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sqlCom.ToString()))
            {
                dbCom.Connection = tx.Connection;
                dbCom.Transaction = tx;
                // Both ids must hold the values the row was stored with for this delete to hit it.
                db.AddInParameter(dbCom, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty));
                db.AddInParameter(dbCom, "@AccessResourceID", DbType.Guid, ReadProperty(AccessResourceIDProperty));
                dbCom.ExecuteNonQuery();
            }
            return;
        }
        #endregion //Data Access
    }
}
