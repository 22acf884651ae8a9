/*
 * Represents one entry in a customer's sales-status history as a CSLA child object that is created
 * or fetched through the data portal and saved inside its parent's transaction. Child_Create gives
 * a new entry a fresh id and the parent customer's id, and Child_Fetch fills all five properties
 * from the current reader row. Child_Insert stamps the logged-in user as the changer and writes
 * one row. AddBusinessRules loads page content and metadata for one key and hands them to
 * AddRules, which attaches the metadata rules and a rule on SalesStatus. Only SalesStatus has a
 * setter; the other values come from loading or from the insert.
 */
namespace Albezo.BusinessServices.Customer
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Text;
    using Csla;
    using Csla.Core;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.BO.Rules;
    using Albezo.CommonServices.MetaDataV2;
    
    /// <summary>
    /// Customer Sales Status History information.
    /// </summary>
    [Serializable]
    public class CustomerSalesStatusHistoryEntity : CPBusinessBase<CustomerSalesStatusHistoryEntity>
    {
        /// <summary>
        /// Identifies the CustomerId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

        /// <summary>
        /// Identifies the SalesStatusHistoryId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> SalesStatusHistoryIdProperty = RegisterProperty<Guid>(p => p.SalesStatusHistoryId);

        /// <summary>
        /// Identifies the SalesStatus property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> SalesStatusProperty = RegisterProperty<IdentityField<string>>(p => p.SalesStatus);

        /// <summary>
        /// Identifies the ChangeDate property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ChangeDateProperty = RegisterProperty<SmartDate>(p => p.ChangeDate);

        /// <summary>
        /// Identifies the ChangeBy property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ChangeByProperty = RegisterProperty<IdentityField<Guid>>(p => p.ChangeBy);

        #region Business Methods and Properties

        /// <summary>
        /// Customer Id.
        /// </summary>
        public Guid CustomerId
        {
            get { return this.GetProperty<Guid>(CustomerIdProperty); }
        }

        /// <summary>
        /// Sales Status History Id.
        /// </summary>
        public Guid SalesStatusHistoryId
        {
            get { return this.GetProperty<Guid>(SalesStatusHistoryIdProperty); }
        }

        /// <summary>
        /// Sales Status.
        /// </summary>
        public IdentityField<string> SalesStatus
        {
            get { return this.GetProperty<IdentityField<string>>(SalesStatusProperty); }
            set { this.SetProperty<IdentityField<string>>(SalesStatusProperty, value); }
        }

        /// <summary>
        /// Sales Status Change Date.
        /// </summary>
        public SmartDate ChangeDate
        {
            get { return this.GetProperty<SmartDate>(ChangeDateProperty); }
        }

        /// <summary>
        /// Changed By (ResourceId)
        /// </summary>
        public IdentityField<Guid> ChangeBy
        {
            get { return this.GetProperty<IdentityField<Guid>>(ChangeByProperty); }
        }

        /// <summary>
        /// Defines the *new* business rules for
        /// this object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are registered first, so the rules added below sit alongside them rather
            // than replacing them.
            base.AddBusinessRules();

            // The single key here must match the key read back in AddRules, otherwise that lookup
            // reads content that was never loaded.
            MobileList<string> pcKeys = new MobileList<string>()
            {
                "86394",
            };

            // One loader call returns both the page content and the metadata for the listed keys.
            var commandLoader = BusinessRulesLoaderCommand.Execute(pcKeys);
            this.AddRules(commandLoader.PageContent, commandLoader.MetaData);
        }

        /// <summary>
        /// Metadata/PageContent rules.
        /// </summary>
        /// <param name="pc">The page content.</param>
        /// <param name="metaData">The metaData.</param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Each source is checked on its own, so a null metadata list still lets the
            // SalesStatus rule be added, and a null page content still lets the metadata rules be
            // added.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
            }

            if (pc != null)
            {
                // The page-content value for the key and the limit 3 are passed to the rule for
                // SalesStatus, whose Id is the value Child_Insert writes to the SalesStatus
                // column.
                BusinessRules.AddRule(new StringMaxLengthRule(SalesStatusProperty, pc.GetPageContentValue("86394"), 3));
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Creates an instance of the object
        /// </summary>
        public CustomerSalesStatusHistoryEntity()
        {
            // Marking as child means the object is saved through its parent list rather than on
            // its own; disabling IEditableObject keeps data-bound UIs from driving BeginEdit and
            // CancelEdit on it.
            MarkAsChild();
            DisableIEditableObject = true;
        }
        #endregion

        #region Data Access
        
        #region Initialize Properties

        /// <summary>
        /// Initializes all reference properties
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            // Both Child_Create and Child_Fetch call this first, before any property values are
            // loaded.
            this.InitializeIdentityFields();
        }
        #endregion

        #region Create

        /// <summary>
        /// Create.
        /// </summary>
        protected void Child_Create(SingleCriteria<CustomerSalesStatusHistoryEntity, CustomerEntity> criteria)
        {
            InitializeReferenceTypeProperties();
            // Each new entry gets a fresh Guid here, which Child_Insert writes unchanged as
            // SalesStatusHistoryId.
            LoadProperty<Guid>(SalesStatusHistoryIdProperty, Guid.NewGuid());
            // The criteria carries the parent CustomerEntity, which the list supplies from its
            // Parent, and only its CustomerId is kept.
            LoadProperty<Guid>(CustomerIdProperty, criteria.Value.CustomerId);
            // Rules are checked after the ids are loaded, so a new entry starts with its
            // broken-rule state already evaluated.
            BusinessRules.CheckRules();
        }
        #endregion

        #region Fetch

        /// <summary>
        /// Gets the CustomerSalesStatusHistoryEntity child object.
        /// </summary>
        internal static CustomerSalesStatusHistoryEntity GetCustomerSalesStatusHistoryEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerSalesStatusHistoryEntity>(reader);
        }

        /// <summary>
        /// Fetch.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();
            LoadProperty<Guid>(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty<Guid>(SalesStatusHistoryIdProperty, reader.GetGuid("SalesStatusHistoryId"));
            // The status pairs the row's Code and Description columns.
            LoadProperty<IdentityField<string>>(SalesStatusProperty, reader.GetCodeField("Code", "Description"));
            LoadProperty<SmartDate>(ChangeDateProperty, reader.GetSmartDate("changeDate"));
            LoadProperty<IdentityField<Guid>>(ChangeByProperty, reader.GetIdentityField("Resourceid", "Name"));
            // Rules run after every property is loaded, so a fetched entry reports broken rules
            // against the stored values.
            BusinessRules.CheckRules();
        }
        #endregion

        #region Insert

        /// <summary>
        /// Insert.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // The changer is always the current logged-in user, overwriting any fetched value; a
            // missing GlobalContext entry makes ToString throw NullReferenceException and a
            // non-Guid string makes new Guid throw FormatException, both before any SQL runs.
            LoadProperty<IdentityField<Guid>>(ChangeByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("INSERT INTO SalesStatusHistory ");
            sb.Append("           (CustomerId, ");
            sb.Append("            SalesStatusHistoryId, ");
            sb.Append("            SalesStatus, ");
            sb.Append("            ChangeDate, ");
            sb.Append("            ChangedBy) ");
            // ChangeDate comes from the database server clock through GETDATE(), not from the
            // ChangeDate property, and the property is not reloaded afterwards, so it keeps its
            // in-memory value.
            sb.Append("VALUES     (@CustomerId,@SalesStatusHistoryId,@SalesStatus,GETDATE(),@ChangeBy)");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // The command borrows the parent's open connection and transaction, so this insert
                // commits or rolls back together with the rest of the parent's save.
                command.Connection = tx.Connection;
                command.Transaction = tx;

                db.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
                db.AddInParameter(command, "@SalesStatusHistoryId", DbType.Guid, ReadProperty<Guid>(SalesStatusHistoryIdProperty));
                // Only the Id part of each identity field is stored; descriptions and names are
                // not written.
                db.AddInParameter(command, "@SalesStatus", DbType.String, ReadProperty<IdentityField<string>>(SalesStatusProperty).Id);
                db.AddInParameter(command, "@ChangeBy", DbType.Guid, ReadProperty<IdentityField<Guid>>(ChangeByProperty).Id);

                command.ExecuteNonQuery();
            }
        }
        #endregion
        #endregion
    }
}
