using System;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

using Csla;
using Csla.Core;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.Contact {
    [Serializable()]
    public class GuestAccessUserEntity : CPBusinessBase<GuestAccessUserEntity> {
        #region Business Methods

        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(p => p.CustomerId);
        public System.Guid CustomerId {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> ContactIdProperty = RegisterProperty<System.Guid>(p => p.ContactId);
        public System.Guid ContactId {
            get { return GetProperty(ContactIdProperty); }
            set { SetProperty(ContactIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid>> ResourceIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.ResourceId);
        public IdentityField<System.Guid> ResourceId {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }


        #endregion Business Methods

        #region Factory Methods

        /// <summary>
        /// Items are always child objects, so they are saved only through the parent list and never
        /// on their own.
        /// </summary>
        public GuestAccessUserEntity() {
            MarkAsChild();
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Used by BO tool to clear all reference type properties before CSLA copy 
        /// deep clones the object to be saved. This prevents the possibility of 
        /// having multiple instances of common reference types after save. A good
        /// example of this is lookups lists, a child object (A) will get the global
        /// list (1) on deserialization, after this the global list will get zeroed
        /// out because the global list is not a dirty child object and will not 
        /// get updated during save. If we did not do the following you would end
        /// up with A having a list instance (2) that no longer exists.
        /// </summary>
        protected void InitializeReferenceTypeProperties() {
            InitializeIdentityFields();
        }

        protected void Child_Create(SingleCriteria<GuestAccessUserEntity, ContactEntity> criteria) {
            // This is here because CSLA copy call does not check object states before copy occurs.
            InitializeReferenceTypeProperties();
            // The customer id comes from the contact's CustomerId identity field, so the parent
            // contact's customer must already be set.
            LoadProperty(CustomerIdProperty, criteria.Value.CustomerId.Id);
            LoadProperty(ContactIdProperty, criteria.Value.ContactId);
        }

        internal static GuestAccessUserEntity GetItem(CPSafeDataReader reader) {
            return DataPortal.FetchChild<GuestAccessUserEntity>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader) {
            // This is here because CSLA copy call does not check object states before copy occurs.
            InitializeReferenceTypeProperties();

            Fetch(reader);
        }

        private void Fetch(CPSafeDataReader reader) {
            LoadProperty(ContactIdProperty, reader.GetGuid("ContactId"));
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            // ResourceId is stored together with its display name and alternate name, which the
            // query must return as the columns Name and AlternateName.
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
        }

        #endregion Factory Methods

        #region Data Access - Writes

        /// <summary>
        /// Inserts a new BO in the database.
        /// </summary>  
        protected void Child_Insert(DbTransaction tx) {
            // The database object is used only to build commands. Each command runs on the
            // caller's transaction connection, so these writes commit or roll back together with
            // the parent's save.
            var db = CPUtilities.CreateDatabase();

            StringBuilder sqlCommand = new StringBuilder(256);
            sqlCommand.Append("INSERT INTO   dbo.GuestAccessUsers (");
            sqlCommand.Append("             ContactId ");
            sqlCommand.Append("            ,CustomerId ");
            sqlCommand.Append("            ,ResourceId ");
            sqlCommand.Append(") VALUES (");
            sqlCommand.Append("             @ContactId ");
            sqlCommand.Append("            ,@CustomerId ");
            sqlCommand.Append("            ,@ResourceId ");
            sqlCommand.Append(")");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString())) {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, ReadProperty(ContactIdProperty));
                db.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                // DBValue turns the identity field into the value sent to the database.
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
            // The row is written before any children are saved, so that child rows can refer to
            // it.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates in the database all changes made to the BO.
        /// </summary>  
        protected void Child_Update(DbTransaction tx) {
            // This statement only sets a key column to its current value; it runs with the same
            // three key values as the delete.
            var db = CPUtilities.CreateDatabase();

            StringBuilder sqlCommand = new StringBuilder(256);
            sqlCommand.Append("UPDATE   dbo.GuestAccessUsers ");
            sqlCommand.Append("SET     ContactId = @ContactId ");
            sqlCommand.Append("WHERE   ContactId = @ContactId ");
            sqlCommand.Append("AND     CustomerId = @CustomerId ");
            sqlCommand.Append("AND     ResourceId = @ResourceId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString())) {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, ReadProperty(ContactIdProperty));
                db.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Self deletes the GuestAccessUserEntity object from database.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx) {
            var db = CPUtilities.CreateDatabase();
            
            StringBuilder sqlCommand = new StringBuilder(256);
            sqlCommand.Append("DELETE   dbo.GuestAccessUsers ");
            sqlCommand.Append("WHERE   ContactId = @ContactId ");
            sqlCommand.Append("AND     CustomerId = @CustomerId ");
            sqlCommand.Append("AND     ResourceId = @ResourceId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString())) {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ContactId", System.Data.DbType.Guid, ReadProperty(ContactIdProperty));
                db.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
        }

        #endregion Data Access - Writes

    }
}
