/*
 * Holds one ProductCurrency row for a product: its own key, the product and category ids, a code
 * field, a nullable price, and the users who created and last updated it. The text used by the
 * validation rules comes from page content loaded in AddBusinessRules. Rules are checked at the
 * end of both Child_Create and Child_Fetch, so a new or loaded item reports broken rules at once.
 * The owning list creates items with the parent ProductEntity as criteria, or fetches them row by
 * row from a reader. Saving then runs Child_Insert, Child_Update or Child_DeleteSelf, and each of
 * these puts its SQL command on the connection and transaction passed in by the parent.
 */
using System;
using System.Data.Common;
using System.Text;

using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Data;

using System.Data;
using Csla.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Csla.Core;

namespace Albezo.BusinessServices.Product {

    /// <summary>
    /// Implements ProductCurrencyEntity (Product Currencyentity).
    /// </summary>
    [Serializable()]
    public class ProductCurrencyEntity : CPBusinessBase<ProductCurrencyEntity>
    {
        #region Business Fields

        /// <summary>ProductcurrencyIdProperty.</summary>
        public static readonly PropertyInfo<Guid> ProductcurrencyIdProperty = RegisterProperty<Guid>(p => p.ProductCurrencyId);
        /// <summary>Gets or sets the ProductcurrencyId Id value.</summary>
        public Guid ProductCurrencyId
        {
            // This is the row's key. Child_Create assigns a fresh Guid, Child_Fetch reads it back,
            // and Child_Update and Child_DeleteSelf match the table row on this value alone.
            get { return GetProperty(ProductcurrencyIdProperty); }
            set { SetProperty(ProductcurrencyIdProperty, value); }
        }
        /// <summary>ProductCategoryIdProperty.</summary>
        public static readonly PropertyInfo<Guid> ProductCategoryIdProperty = RegisterProperty<Guid>(p => p.ProductCategoryId);
        /// <summary>Gets or sets the ProductCategoryId Id value.</summary>
        public Guid ProductCategoryId
        {
            get { return GetProperty(ProductCategoryIdProperty); }
            set { SetProperty(ProductCategoryIdProperty, value); }
        }
        /// <summary>ProductIdProperty.</summary>
        public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(p => p.ProductId);
        /// <summary>Gets or sets the ProductId Id value.</summary>
        public Guid ProductId
        {
            get { return GetProperty(ProductIdProperty); }
            set { SetProperty(ProductIdProperty, value); }
        }
        /// <summary>CodeProperty.</summary>
        public static readonly PropertyInfo<IdentityField<string>> CodeProperty = RegisterProperty<IdentityField<string>>(p => p.Code);
        /// <summary>Gets or sets the Product Category Code.</summary>
        /// <value>The Product Category Code.</value>
        public IdentityField<string> Code
        {
            // Only the code's Id is written to the Code column on insert and update, while the
            // fetch fills the field from both the Code and Description columns.
            get { return GetProperty(CodeProperty); }
            set { SetProperty(CodeProperty, value); }
        }
        /// <summary>PriceProperty.</summary>
        public static readonly PropertyInfo<decimal?> PriceProperty = RegisterProperty<decimal?>(p => p.Price);
        /// <summary>Gets or sets the Product Price.</summary>
        /// <value>The Product Price.</value>
        public decimal? Price
        {
            // A fetched row can leave the price null, while Child_Create starts it at zero. The
            // min and max rules bound it to the range from -1000000000000 to 1000000000000.
            get { return GetProperty(PriceProperty); }
            set { SetProperty(PriceProperty, value); }
        }
        /// <summary>CreatedByProperty.</summary>
        public static readonly PropertyInfo<Guid?> CreatedByProperty = RegisterProperty<Guid?>(p => p.CreatedBy);
        /// <summary>Gets or sets the CreatedBy Id value.</summary>
        public Guid? CreatedBy
        {
            // Callers do not set the audit ids in the data paths: Child_Insert fills both from the
            // logged-in user, and Child_Update refreshes only UpdatedBy.
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }
        /// <summary>UpdatedByProperty.</summary>
        public static readonly PropertyInfo<Guid?> UpdatedByProperty = RegisterProperty<Guid?>(p => p.UpdatedBy);
        /// <summary>Gets or sets the UpdatedBy Id value.</summary>
        public Guid? UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        #endregion

        #region Rules


        /// <summary>
        /// Both page content keys are sent to the rules loader in one call, and AddRules then looks
        /// up the rule text under these same keys.
        /// </summary>
        protected override void AddBusinessRules() 
		{
            base.AddBusinessRules();
            MobileList<string> myPageContentList = new MobileList<string>();
            myPageContentList.Add("76118");
            myPageContentList.Add("62367"); 
            // The command returns both the page content and the metadata, and AddRules checks each
            // of them for null separately.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(myPageContentList, "");
            this.AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // Rules driven by metadata are added first, independently of page content, and they
            // are skipped entirely when no metadata came back.
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);

            // The fixed Code and Price rules are registered only when page content was loaded;
            // with null page content none of them are added.
            if (pc != null)
            {
                // Code is required and may be at most 3 characters, and both rules take their text
                // from the same key. For example, a 4-character code breaks only the length rule.
                BusinessRules.AddRule(new StringRequiredRule(CodeProperty, pc.GetPageContentValue("76118")));
                BusinessRules.AddRule(new StringMaxLengthRule(CodeProperty, pc.GetPageContentValue("76118"), 3));
                // The price range is checked by two separate rules that share the second key's
                // text. For example, a price of 1000000000001 breaks only the maximum rule.
                BusinessRules.AddRule(new MaxValueRule<decimal>(PriceProperty, pc.GetPageContentValue("62367"), 1000000000000));
                BusinessRules.AddRule(new MinValueRule<decimal>(PriceProperty, pc.GetPageContentValue("62367"), -1000000000000));
            }
        }
        #endregion

        /// <summary>
        /// Creates a child entity.
        /// </summary>
        public ProductCurrencyEntity()
        {
            // The entity is marked as a child so that it is saved through its parent rather than
            // on its own, and IEditableObject handling is switched off for it.
            MarkAsChild();
            DisableIEditableObject = true;
        }
        /// <summary>
        /// Initializes the reference type properties.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            // This is called first in both Child_Create and Child_Fetch, before any property is
            // loaded.
            InitializeIdentityFields();
        }
        #region Data Access

        protected void Child_Create(SingleCriteria<ProductCurrencyEntity, ProductEntity> criteria)
        {
            InitializeReferenceTypeProperties();
            // criteria.Value is the parent ProductEntity and must be non-null, or this check
            // throws. A product without a category leaves ProductCategoryId at its default, and
            // that value is written as it stands on insert.
            if (criteria.Value.ProductCategoryId != null)
                LoadProperty(ProductCategoryIdProperty, criteria.Value.ProductCategoryId.Id);
            LoadProperty(ProductIdProperty, criteria.Value.ProductId);           
            // The key is generated here rather than by the database, so the insert supplies
            // ProductCurrencyId as a parameter.
            LoadProperty(ProductcurrencyIdProperty, System.Guid.NewGuid());
            LoadProperty(PriceProperty, 0);
            // Running the rules now makes the new item's validity reflect its initial values
            // before any edit.
            this.BusinessRules.CheckRules();
        }

        #endregion
        #region Factory Methods
        internal static ProductCurrencyEntity GetProductCurrencyEntity(CPSafeDataReader reader)
        {
            // The reader is passed on to Child_Fetch already positioned on the current row, and
            // only that row is read. The list advances the reader.
            return DataPortal.FetchChild<ProductCurrencyEntity>(reader);
        }
        #endregion
        #region Data Access - Fetch

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();
            // Columns are read by name, so the query behind the reader must return
            // ProductCurrencyId, ProductCategoryId, ProductId, Code, Description and Price.
            // CreatedBy and UpdatedBy are not loaded here.
            LoadProperty(ProductcurrencyIdProperty, reader.GetGuid("ProductCurrencyId"));
            LoadProperty(ProductCategoryIdProperty, reader.GetGuid("ProductCategoryId"));
            LoadProperty(ProductIdProperty, reader.GetGuid("ProductId"));
            LoadProperty(CodeProperty, reader.GetCodeField("Code", "Description"));
            LoadProperty(PriceProperty, reader.GetNullableDecimal("Price"));
            // Checking the rules after loading flags stored data that breaks them, such as a code
            // longer than 3 characters, as soon as the item is loaded.
            this.BusinessRules.CheckRules();          
        }

        #endregion

        #region Data Access - Insert

        protected void Child_Insert(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            // The logged-in user is read from the global context as a string. If the entry is
            // missing, ToString throws NullReferenceException, and if it is not a Guid string, the
            // Guid constructor throws FormatException; either way this happens before any SQL
            // runs.
            LoadProperty(CreatedByProperty, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            LoadProperty(UpdatedByProperty, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            StringBuilder SQLQueryString = new StringBuilder(512);
            SQLQueryString.Append("INSERT INTO ProductCurrency ");
            SQLQueryString.Append("           (ProductCategoryId, ");
            SQLQueryString.Append("            ProductId, ");
            SQLQueryString.Append("            Code, ");
            SQLQueryString.Append("            ProductCurrencyId, ");
            SQLQueryString.Append("            Price, ");
            SQLQueryString.Append("            CreatedOn, ");
            SQLQueryString.Append("            CreatedBy, ");
            SQLQueryString.Append("            UpdatedOn, ");
            SQLQueryString.Append("            UpdatedBy) ");
            // CreatedOn and UpdatedOn come from the server's GetDate() rather than from
            // parameters, so both take the database clock.
            SQLQueryString.Append("VALUES     (@ProductCategoryId,@ProductId,@Code,@ProductCurrencyId,@Price, ");
            SQLQueryString.Append("            GetDate(),@CreatedBy,GetDate(),@UpdatedBy)");

            using (DbCommand addCommand = CPUtilities.GetSqlStringCommand(db, SQLQueryString.ToString()))
            {
                // The command is bound to the caller's transaction and its connection, so the
                // insert commits or rolls back together with the rest of the parent's save. Here
                // db only builds the command and adds the parameters.
                addCommand.Connection = tx.Connection;
                addCommand.Transaction = tx;
                db.AddInParameter(addCommand, "@ProductCategoryId", System.Data.DbType.Guid, ReadProperty(ProductCategoryIdProperty));
                db.AddInParameter(addCommand, "@ProductId", System.Data.DbType.Guid, ReadProperty(ProductIdProperty));
                // Only the Id of the code field is stored, not its description.
                db.AddInParameter(addCommand, "@Code", System.Data.DbType.String, ReadProperty(CodeProperty).Id);
                db.AddInParameter(addCommand, "@ProductCurrencyId", System.Data.DbType.Guid, ReadProperty(ProductcurrencyIdProperty));
                db.AddInParameter(addCommand, "@Price", System.Data.DbType.Decimal, ReadProperty(PriceProperty));
                db.AddInParameter(addCommand, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty));
                db.AddInParameter(addCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty));
                addCommand.ExecuteNonQuery();
            }
        }
        #endregion
        #region Data Access - Update


        protected void Child_Update(DbTransaction tx)
        {
            // Only UpdatedBy is refreshed, and it fails the same way as in the insert when the
            // user entry is missing or malformed. CreatedBy and CreatedOn are not in the SET list,
            // so they keep their inserted values.
            LoadProperty(UpdatedByProperty, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));          
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder SQLQueryString = new StringBuilder(256);

            SQLQueryString.Append("UPDATE ProductCurrency ");
            SQLQueryString.Append("SET    ProductCategoryId = @ProductCategoryId, ");
            SQLQueryString.Append("       ProductId = @ProductId, ");
            SQLQueryString.Append("       Code = @Code, ");
            SQLQueryString.Append("       Price = @Price, ");
            SQLQueryString.Append("       UpdatedOn = Getdate(), ");
            SQLQueryString.Append("       UpdatedBy = @UpdatedBy ");
            // The statement matches on the key only. If no row has that key, it affects zero rows
            // and nothing here reports it.
            SQLQueryString.Append("WHERE  ProductCurrencyId = @ProductCurrencyId");

            using (DbCommand updateCommand = CPUtilities.GetSqlStringCommand(db, SQLQueryString.ToString()))
            {

                // The update joins the caller's transaction in the same way as the insert.
                updateCommand.Connection = tx.Connection;
                updateCommand.Transaction = tx;

                db.AddInParameter(updateCommand, "@ProductCategoryId", System.Data.DbType.Guid, ReadProperty(ProductCategoryIdProperty));
                db.AddInParameter(updateCommand, "@ProductId", System.Data.DbType.Guid, ReadProperty(ProductIdProperty));
                db.AddInParameter(updateCommand, "@Code", System.Data.DbType.String, ReadProperty(CodeProperty).Id);
                db.AddInParameter(updateCommand, "@Price", System.Data.DbType.Decimal, ReadProperty(PriceProperty));
                db.AddInParameter(updateCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty));
                db.AddInParameter(updateCommand, "@ProductCurrencyId", System.Data.DbType.Guid, ReadProperty(ProductcurrencyIdProperty));
                updateCommand.ExecuteNonQuery();
            }
        }
        #endregion
        #region Data Access - Delete

        /// <summary>
        /// Only this entity's row is removed, by key, within the parent's transaction.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder SQLQueryString = new StringBuilder(128);

            SQLQueryString.Append("DELETE FROM ProductCurrency  ");
            SQLQueryString.Append("WHERE ProductCurrencyId = @ProductCurrencyId ");

            using (DbCommand deleteCommand = CPUtilities.GetSqlStringCommand(db, SQLQueryString.ToString()))
            {
                deleteCommand.Connection = tx.Connection;
                deleteCommand.Transaction = tx;
                
                db.AddInParameter(deleteCommand, "@ProductCurrencyId", System.Data.DbType.Guid, ReadProperty(ProductcurrencyIdProperty));
                deleteCommand.ExecuteNonQuery();
            }
        }
        #endregion

    }
}
