using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Represents a function assigned to a resource.
    /// </summary>
    [Serializable]
    public class FunctionEntity : CPBusinessBase<FunctionEntity>
    {
        #region Business Properties and Methods

        #region Property Declarations

        /// <summary>
        /// Contains the property info for the FunctionId property.
        /// </summary>
        /// <value>The property info for the FunctionId property.</value>
        public static readonly PropertyInfo<Guid>
            FunctionIdProperty = RegisterProperty<Guid>(p => p.FunctionId);

        /// <summary>
        /// Gets or sets the FunctionId value.
        /// </summary>
        /// <value>The FunctionId.</value>
        public Guid FunctionId
        {
            get { return GetProperty<Guid>(FunctionIdProperty); }
            set { SetProperty(FunctionIdProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the ResourceId property.
        /// </summary>
        /// <value>The property info for the ResourceId property.</value>
        public static readonly PropertyInfo<Guid>
            ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);

        /// <summary>
        /// Gets or sets the ResourceId value.
        /// </summary>
        /// <value>The ResourceId.</value>
        public Guid ResourceId
        {
            get { return GetProperty<Guid>(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the FunctionName property.
        /// </summary>
        /// <value>The property info for the FunctionName property.</value>
        public static readonly PropertyInfo<string> FunctionNameProperty = RegisterProperty<string>(p => p.FunctionName);

        /// <summary>
        /// Gets or sets the FunctionName value.
        /// </summary>
        /// <value>The FunctionName.</value>
        public string FunctionName
        {
            get { return GetProperty<string>(FunctionNameProperty); }
            set { SetProperty(FunctionNameProperty, value); }
        }

        #endregion

        #endregion // Business Methods

#if !SILVERLIGHT
        #region Data Access
        #region Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="FunctionEntity"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Child object.</remarks>
        public FunctionEntity()
            : base()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Loads an instance of the FunctionEntity class.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns>FunctionEntity with loaded object.</returns>
        internal static FunctionEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FunctionEntity>(reader);
        }

        /// <summary>
        /// Initializes the lists.
        /// </summary>
        protected void InitializeLists()
        {
        }
        #endregion

        #region Data Access - Fetch

        /// <summary>
        /// Fetches the business data for create.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        [RunLocal]
        protected void Child_Create(SingleCriteria<FunctionEntity, ResourceEntity> criteria)
        {
            // Identify the object with a value
            InitializeIdentityFields();

            // Define what lists should be init'ed with null values.
            InitializeLists();

            // Initialize parent column values.
            LoadProperty(ResourceIdProperty, criteria.Value.ResourceId);

            // Check all object level validation rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the business data.
        /// Called from FunctionEntityList.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <remarks>This is called when fetching the FunctionEntityList.</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Identify the object with a value
            InitializeIdentityFields();

            // Define what lists should be init'ed with null values.
            InitializeLists();

            // Fetch the business data.
            Fetch(reader);

            // Check all object level validation rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(FunctionIdProperty, reader.GetGuid("FunctionId"));
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty(FunctionNameProperty, reader.GetString("FunctionName"));
        }
        #endregion

        #region Data Access - Insert

        /// <summary>
        /// Called when this function is being inserted.
        /// </summary>
        /// <param name="tx">The tx.</param>
        /// <remarks>This is called from the FunctionEntityList.</remarks>
        protected void Child_Insert(DbTransaction tx)
        {
            var sql = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder();

            cmdText.Append("INSERT INTO  [ResourceFunction] (");
            cmdText.Append("             FunctionId ");
            cmdText.Append("            ,ResourceId ");
            cmdText.Append(") VALUES (");
            cmdText.Append("             @FunctionId ");
            cmdText.Append("            ,@ResourceId ");
            cmdText.Append(")");

            using (var cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                sql.AddInParameter(cmd, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty));
                sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));

                cmd.ExecuteNonQuery();
            }

            FieldManager.UpdateChildren(tx);
        }

        #endregion

        #region Data Access - Update

        /// <summary>
        /// Executes Update.
        /// </summary>
        /// <param name="tx">The tx.</param>
        protected void Child_Update(DbTransaction tx)
        {
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }
        #endregion

        #region Data Access - Delete

        /// <summary>
        /// Deletes the specifice instance with data.
        /// </summary>
        /// <param name="tx">The tx.</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            var sql = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder();

            cmdText.Append("DELETE  [ResourceFunction] ");
            cmdText.Append("WHERE   FunctionId = @FunctionId ");
            cmdText.Append("AND     ResourceId = @ResourceId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                sql.AddInParameter(cmd, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty));
                sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));

                cmd.ExecuteNonQuery();
            }
        }

        #endregion
        #endregion

#endif //!SILVERLIGHT
    }
}
