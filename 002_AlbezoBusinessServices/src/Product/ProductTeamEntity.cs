/*
 * Represents one team member assigned to a product, stored as a row of the ProductTeam table keyed
 * by product category, product and resource. As a child object it is either created from its
 * parent ProductEntity, which supplies the category and product ids, or fetched from a reader row
 * that also carries the resource's title, location, office number and email address. Insert and
 * delete run plain SQL on the connection and transaction the caller passes in, so they take part
 * in the parent's save. Only the three ids are written.
 */
using System;
using System.Data.Common;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Product
{
    [Serializable()]
    public class ProductTeamEntity : CPBusinessBase<ProductTeamEntity>
    {
        #region Business Methods

        /// <summary>
        /// Category, product and resource together identify the row; Child_DeleteSelf matches on
        /// all three.
        /// </summary>
        public static readonly PropertyInfo<Guid> ProductCategoryIdProperty = RegisterProperty<Guid>(p => p.ProductCategoryId);
        public Guid ProductCategoryId
        {
            get
            {
                return GetProperty(ProductCategoryIdProperty);
            }
            set
            {
                SetProperty(ProductCategoryIdProperty, value);
            }
        }
        public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(p => p.ProductId);
        public Guid ProductId
        {
            get
            {
                return GetProperty(ProductIdProperty);
            }
            set
            {
                SetProperty(ProductIdProperty, value);
            }
        }
        /// <summary>
        /// Settable, so a resource can be chosen after Child_Create. Child_Insert and
        /// Child_DeleteSelf both read its Id, so it must hold a value before a save.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public IdentityField<Guid> ResourceId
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
        /// Location, title, office number and email have no setters and are not part of the insert.
        /// A newly created entity therefore keeps them at their defaults until it is fetched again.
        /// </summary>
        public static readonly PropertyInfo<string> LocationProperty = RegisterProperty<string>(p => p.Location);
        public string Location
        {
            get
            {
                return GetProperty(LocationProperty);
            }
        }
        public static readonly PropertyInfo<string> TitleProperty = RegisterProperty<string>(p => p.Title);
        public string Title
        {
            get
            {
                return GetProperty(TitleProperty);
            }
        }
        public static readonly PropertyInfo<string> OfficeNumberProperty = RegisterProperty<string>(p => p.OfficeNumber);
        public string OfficeNumber
        {
            get
            {
                return GetProperty(OfficeNumberProperty);
            }
        }
        public static readonly PropertyInfo<string> EmailAddressProperty = RegisterProperty<string>(p => p.EmailAddress);
        public string EmailAddress
        {
            get
            {
                return GetProperty(EmailAddressProperty);
            }
        }

        #endregion
        #region Factory Methods

        /// <summary>
        /// Marks the object as a child so it is saved through its parent. It also turns off
        /// IEditableObject handling so data binding does not begin or cancel edits on it.
        /// </summary>
        public ProductTeamEntity()
        {
            MarkAsChild();
            DisableIEditableObject = true;
        }

        /// <summary>
        /// The category id is taken from the Id of the parent's identity field, while the product
        /// id is copied directly. Rules are checked afterwards because LoadProperty bypasses them.
        /// </summary>
        protected void Child_Create(SingleCriteria<ProductTeamEntity, ProductEntity> criteria)
        {
            LoadProperty(ProductCategoryIdProperty, criteria.Value.ProductCategoryId.Id);
            LoadProperty(ProductIdProperty, criteria.Value.ProductId);
            BusinessRules.CheckRules();
        }

        internal static ProductTeamEntity GetProductTeamEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductTeamEntity>(reader);
        }

        #endregion
        #region Child Data Access

        /// <summary>
        /// Reads the reader's current row without advancing it; the list's Child_Fetch owns the
        /// Read loop.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ProductCategoryIdProperty, reader.GetGuid("ProductCategoryId"));
            LoadProperty(ProductIdProperty, reader.GetGuid("ProductId"));
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
            LoadProperty(TitleProperty, reader.GetString("Title"));
            LoadProperty(LocationProperty, reader.GetString("Location"));
            LoadProperty(OfficeNumberProperty, reader.GetString("OfficeNumber"));
            LoadProperty(EmailAddressProperty, reader.GetString("EmailAddress"));
            BusinessRules.CheckRules();
        }
        protected void Child_Insert(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(256);
            query.Append("INSERT INTO ProductTeam ");
            query.Append("           (ProductCategoryId, ");
            query.Append("            ProductId, ");
            query.Append("            ResourceId) ");
            query.Append("VALUES     (@ProductCategoryId,@ProductId,@ResourceId)");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                // Binding the command to the transaction's connection keeps the insert inside the
                // caller's transaction, so a failure later in the same save can roll it back.
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@ProductCategoryId", DbType.Guid, (ReadProperty(ProductCategoryIdProperty)));
                db.AddInParameter(command, "@ProductId", DbType.Guid, (ReadProperty(ProductIdProperty)));
                db.AddInParameter(command, "@ResourceId", DbType.Guid, (ReadProperty(ResourceIdProperty).Id));
                command.ExecuteNonQuery();
            }
        }
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(128);
            query.Append("DELETE FROM ProductTeam ");
            // The affected-row count from ExecuteNonQuery is ignored, so a delete that matches no
            // row raises no error.
            query.Append("WHERE ProductCategoryId = @ProductCategoryId AND ProductId=@ProductId AND ResourceId=@ResourceId ");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@ProductCategoryId", DbType.Guid, (ReadProperty(ProductCategoryIdProperty)));
                db.AddInParameter(command, "@ProductId", DbType.Guid, (ReadProperty(ProductIdProperty)));
                db.AddInParameter(command, "@ResourceId", DbType.Guid, (ReadProperty(ResourceIdProperty).Id));
                command.ExecuteNonQuery();
            }
        }
        #endregion

    }
}
