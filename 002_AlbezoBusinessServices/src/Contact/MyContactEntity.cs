/*
 * Maps one row of the dbo.MyContact table, which links a resource to a customer's contact plus
 * three OL identifier strings and two SmartDate stamps, as a CSLA child business object. A parent
 * creates it through NewMyContact, which the data portal routes to Child_Create, or loads it from
 * a reader through GetItem and Child_Fetch. Saving goes through Child_Insert, Child_Update or
 * Child_DeleteSelf, each of which runs on the connection and transaction the parent passes in.
 * Validation combines metadata-driven rules with fixed string length limits. CheckMyContact is a
 * separate lookup on its own connection that tells whether a resource already has a given customer
 * contact.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq.Expressions;
using System.Text;

using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlTypes;
using System.Data.Common;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Csla.Core;

namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// The CSLA data portal serializes business objects when it moves them, so the attribute is
    /// required for the type to cross it.
    /// </summary>
    [Serializable()]
    public class MyContactEntity : CPBusinessBase<MyContactEntity>
    {
        #region Business methods

        /// <summary>
        /// Primary key of the row; Child_Create generates it, and Child_Update and Child_DeleteSelf
        /// use it as their only WHERE condition.
        /// </summary>
        public static readonly PropertyInfo<Guid> MyContactIdProperty = RegisterProperty<Guid>(p => p.MyContactId);

        public Guid MyContactId
        {
            get { return GetProperty(MyContactIdProperty); }
            set { SetProperty(MyContactIdProperty, value); }
        }

        /// <summary>
        /// Filled from the logged-in user when the object is created, not from the contact.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceID);

        public Guid ResourceID
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Nullable because Fetch reads it with GetNullableGuid; Child_Create fills it from the
        /// contact's customer.
        /// </summary>
        public static readonly PropertyInfo<Guid?> CustomerIdProperty = RegisterProperty<Guid?>(p => p.CustomerID);

        public Guid? CustomerID
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> ContactIdProperty = RegisterProperty<Guid?>(p => p.ContactID);

        public Guid? ContactID
        {
            get { return GetProperty(ContactIdProperty); }
            set { SetProperty(ContactIdProperty, value); }
        }

        /// <summary>
        /// Limited to 600 characters by AddRules, but only when page content is loaded.
        /// </summary>
        public static readonly PropertyInfo<string> OLEntryIdProperty = RegisterProperty<string>(p => p.OLEntryId);

        public string OLEntryId
        {
            get { return GetProperty(OLEntryIdProperty); }
            set { SetProperty(OLEntryIdProperty, value); }
        }

        public static readonly PropertyInfo<string> OLFolderIdProperty = RegisterProperty<string>(p => p.OLFolderId);

        public string OLFolderId
        {
            get { return GetProperty(OLFolderIdProperty); }
            set { SetProperty(OLFolderIdProperty, value); }
        }

        /// <summary>
        /// Limited to 1000 characters, a higher limit than the other two OL strings.
        /// </summary>
        public static readonly PropertyInfo<string> OLStoreIdProperty = RegisterProperty<string>(p => p.OLStoreId);

        public string OLStoreId
        {
            get { return GetProperty(OLStoreIdProperty); }
            set { SetProperty(OLStoreIdProperty, value); }
        }

        /// <summary>
        /// SmartDate lets the value be empty; its DBValue is what gets written, so an empty date is
        /// stored as NULL.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ExLastModifiedDateProperty = RegisterProperty<SmartDate>(p => p.ExLastModifiedDate);

        public SmartDate ExLastModifiedDate
        {
            get { return GetProperty(ExLastModifiedDateProperty); }
            set { SetProperty(ExLastModifiedDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ExUpdatedOnProperty = RegisterProperty<SmartDate>(p => p.ExUpdatedOn);

        public SmartDate ExUpdatedOn
        {
            get { return GetProperty(ExUpdatedOnProperty); }
            set { SetProperty(ExUpdatedOnProperty, value); }
        }
        #endregion

        #region Business methods codegen

        /// <summary>
        /// Asks BusinessRulesLoaderCommand for the page content and metadata of the screen ID and
        /// extra-fields keys, then hands both to AddRules. The base rules are added first, so they
        /// stay in place alongside the loaded ones.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<string> objList = new MobileList<string>();
            objList.Add(CPMetaDataHelper.SCR_ID);
            objList.Add(CPMetaDataHelper.SCR_EXTFLDS);
            var pc = BusinessRulesLoaderCommand.Execute(objList);
            AddRules(pc.PageContent, pc.MetaData);
        }

        /// <summary>
        /// Metadata rules and the length rules are independent: a null metaData only skips the
        /// metadata rules, and a null pc skips all three length rules, leaving the OL strings
        /// unbounded.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
         {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(this.BusinessRules, FieldManager);
            }
            if (pc != null)
            {
                // The second argument is a key for the rule, not the property's display text; the
                // limits here are 600, 600 and 1000.
                BusinessRules.AddRule(
                    new StringMaxLengthRule(
                        OLEntryIdProperty,
                        "x-OLEntryId",
                        600));
                BusinessRules.AddRule(
                    new StringMaxLengthRule(
                        OLFolderIdProperty, "x-OLFolderId",
                        600));
                BusinessRules.AddRule(
                    new StringMaxLengthRule(
                        OLStoreIdProperty, "x-OLStoreId",
                        1000));
            }
        }
        #endregion

        #region Child methods codegen

        /// <summary>
        /// The public parameterless constructor is what the data portal uses to instantiate the
        /// object. MarkAsChild means it cannot be saved on its own, only through its parent's
        /// update.
        /// </summary>
        public MyContactEntity()
		{
			MarkAsChild();
			// Turns off CSLA's IEditableObject support, so data binding's BeginEdit/EndEdit calls
			// do not start or commit edit levels on this object.
			DisableIEditableObject = true;
		}
        
        /// <summary>
        /// Wraps the contact in a SingleCriteria so the data portal can match it to the
        /// Child_Create overload below.
        /// </summary>
        internal static MyContactEntity NewMyContact(ContactEntity contact)
		{
			return DataPortal.CreateChild<MyContactEntity>(new SingleCriteria<MyContactEntity, ContactEntity>(contact));
		}
		
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }

        /// <summary>
        /// Uses LoadProperty rather than the setters, so no rules run and the fields are not marked
        /// as changed while defaults are set. GlobalContext["LoggedInUser"] must hold a Guid
        /// string. If it is missing, ToString throws, and if it is not a Guid, the Guid constructor
        /// throws.
        /// </summary>
        protected void Child_Create(SingleCriteria<MyContactEntity, ContactEntity> criteria)
		{
            InitializeReferenceTypeProperties();

            LoadProperty(ResourceIdProperty, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            // The contact's CustomerId must be non-null, because its Id is read directly.
            LoadProperty(CustomerIdProperty, criteria.Value.CustomerId.Id);
            LoadProperty(ContactIdProperty, criteria.Value.ContactId);
            // The key is created here instead of by the database, so Child_Insert can send it as a
            // parameter and the object knows its key before saving.
            LoadProperty(MyContactIdProperty, Guid.NewGuid());
		}

        /// <summary>
        /// The reader must already be positioned on a row; FetchChild routes it to Child_Fetch.
        /// </summary>
        internal static MyContactEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<MyContactEntity>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();
            Fetch(reader);
        }

        /// <summary>
        /// The column names must match the SELECT the caller ran. Nullable Guid and SmartDate
        /// readers map NULL columns to null or empty values.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(MyContactIdProperty, reader.GetGuid("MyContactId"));
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceID"));
            LoadProperty(CustomerIdProperty, reader.GetNullableGuid("CustomerID"));
            LoadProperty(ContactIdProperty, reader.GetNullableGuid("ContactID"));
            LoadProperty(OLEntryIdProperty, reader.GetString("OLEntryId"));
            LoadProperty(OLFolderIdProperty, reader.GetString("OLFolderId"));
            LoadProperty(OLStoreIdProperty, reader.GetString("OLStoreId"));
            LoadProperty(ExLastModifiedDateProperty, reader.GetSmartDate("ExLastModifiedDate"));
            LoadProperty(ExUpdatedOnProperty, reader.GetSmartDate("ExUpdatedOn"));
        }

        /// <summary>
        /// Runs inside the parent's transaction by taking its connection, so this insert commits or
        /// rolls back together with the rest of the parent save.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            SqlDatabase cpsdb = CPUtilities.CreateDatabase();
            StringBuilder stmt = new StringBuilder(512);
            stmt.Append("INSERT INTO   dbo.MyContact (");
            stmt.Append("             MyContactId ");
            stmt.Append("            ,ResourceID ");
            stmt.Append("            ,CustomerID ");
            stmt.Append("            ,ContactID ");
            stmt.Append("            ,OLEntryId ");
            stmt.Append("            ,OLFolderId ");
            stmt.Append("            ,OLStoreId ");
            stmt.Append("            ,ExLastModifiedDate ");
            stmt.Append("            ,ExUpdatedOn ");
            stmt.Append(") VALUES (");
            stmt.Append("             @MyContactId ");
            stmt.Append("            ,@ResourceID ");
            stmt.Append("            ,@CustomerID ");
            stmt.Append("            ,@ContactID ");
            stmt.Append("            ,@OLEntryId ");
            stmt.Append("            ,@OLFolderId ");
            stmt.Append("            ,@OLStoreId ");
            stmt.Append("            ,@ExLastModifiedDate ");
            stmt.Append("            ,@ExUpdatedOn ");
            stmt.Append(")");

            // The command's connection and transaction are overwritten with the transaction's
            // connection, so the database object is only used to build the command and add
            // parameters.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpsdb, stmt.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                // Parameter names must match the placeholders in the statement above. ReadProperty
                // reads the values without authorization checks.
                cpsdb.AddInParameter(cmd, "@MyContactId", DbType.Guid, ReadProperty(MyContactIdProperty));
                cpsdb.AddInParameter(cmd, "@ResourceID", DbType.Guid, ReadProperty(ResourceIdProperty));
                cpsdb.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIdProperty));
                cpsdb.AddInParameter(cmd, "@ContactID", DbType.Guid, ReadProperty(ContactIdProperty));
                // AnsiString sends the OL strings as non-Unicode text.
                cpsdb.AddInParameter(cmd, "@OLEntryId", DbType.AnsiString, ReadProperty(OLEntryIdProperty));
                cpsdb.AddInParameter(cmd, "@OLFolderId", DbType.AnsiString, ReadProperty(OLFolderIdProperty));
                cpsdb.AddInParameter(cmd, "@OLStoreId", DbType.AnsiString, ReadProperty(OLStoreIdProperty));
                // DBValue turns an empty SmartDate into DBNull.Value rather than a minimum date.
                cpsdb.AddInParameter(cmd, "@ExLastModifiedDate", DbType.DateTime, ReadProperty(ExLastModifiedDateProperty).DBValue);
                cpsdb.AddInParameter(cmd, "@ExUpdatedOn", DbType.DateTime, ReadProperty(ExUpdatedOnProperty).DBValue);

                cmd.ExecuteNonQuery();
            }
            // Children are saved only after this row is inserted, in the same transaction.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Every column except MyContactId is overwritten with the current values, so the row's key
        /// never changes through an update.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            SqlDatabase cpsdb = CPUtilities.CreateDatabase();
            StringBuilder stmt = new StringBuilder(256);
            stmt.Append("UPDATE   dbo.MyContact ");
            stmt.Append("SET     ResourceID = @ResourceID ");
            stmt.Append("       ,CustomerID = @CustomerID ");
            stmt.Append("       ,ContactID = @ContactID ");
            stmt.Append("       ,OLEntryId = @OLEntryId ");
            stmt.Append("       ,OLFolderId = @OLFolderId ");
            stmt.Append("       ,OLStoreId = @OLStoreId ");
            stmt.Append("       ,ExLastModifiedDate = @ExLastModifiedDate ");
            stmt.Append("       ,ExUpdatedOn = @ExUpdatedOn ");
            stmt.Append("WHERE   MyContactId = @MyContactId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpsdb, stmt.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                cpsdb.AddInParameter(cmd, "@MyContactId", DbType.Guid, ReadProperty(MyContactIdProperty));
                cpsdb.AddInParameter(cmd, "@ResourceID", DbType.Guid, ReadProperty(ResourceIdProperty));
                cpsdb.AddInParameter(cmd, "@CustomerID", DbType.Guid, ReadProperty(CustomerIdProperty));
                cpsdb.AddInParameter(cmd, "@ContactID", DbType.Guid, ReadProperty(ContactIdProperty));
                cpsdb.AddInParameter(cmd, "@OLEntryId", DbType.AnsiString, ReadProperty(OLEntryIdProperty));
                cpsdb.AddInParameter(cmd, "@OLFolderId", DbType.AnsiString, ReadProperty(OLFolderIdProperty));
                cpsdb.AddInParameter(cmd, "@OLStoreId", DbType.AnsiString, ReadProperty(OLStoreIdProperty));
                cpsdb.AddInParameter(cmd, "@ExLastModifiedDate", DbType.DateTime, ReadProperty(ExLastModifiedDateProperty).DBValue);
                cpsdb.AddInParameter(cmd, "@ExUpdatedOn", DbType.DateTime, ReadProperty(ExUpdatedOnProperty).DBValue);

                cmd.ExecuteNonQuery();
            }

            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Deletes by key alone, in the parent's transaction. Unlike insert and update, it does not
        /// call FieldManager.UpdateChildren.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase cpsdb = CPUtilities.CreateDatabase();
            StringBuilder stmt = new StringBuilder(128);
            stmt.Append("DELETE   dbo.MyContact ");
            stmt.Append("WHERE   MyContactId = @MyContactId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpsdb, stmt.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                cpsdb.AddInParameter(cmd, "@MyContactId", DbType.Guid, ReadProperty(MyContactIdProperty));

                cmd.ExecuteNonQuery();
            }
        }
        #endregion

        /// <summary>
        /// This function will check the MyContact table from the database to find whether we already have this contact in the table. 
        /// This is to prevent duplicate records in this table.
        /// </summary>
        /// <param name="sCustomerId">The customer of the contact.</param>
        /// <param name="contactId">The contact to look for.</param>
        /// <param name="resourceId">The resource whose list is checked.</param>
        /// <returns> true if contact exits</returns>
        public bool CheckMyContact(Guid sCustomerId, Guid contactId, Guid resourceId)
        {
            // If any of the three IDs is Guid.Empty, the method returns false without querying, so
            // an empty ID never counts as a duplicate.
            bool found = false;
            if (sCustomerId == Guid.Empty || contactId == Guid.Empty || resourceId == Guid.Empty)
            { return found; }
            // Create the EL 3.0 Database instance and open a connection from the config file
            SqlDatabase cpsdb = (SqlDatabase)DatabaseFactory.CreateDatabase("AlbezoConnection");
            // This lookup opens its own connection, separate from any transaction passed to the
            // child save methods.
            SqlConnection cnn = (SqlConnection)cpsdb.CreateConnection();
            cnn.Open();
            object obj;
            // Construct a string to use with the retrieval of data from the Database 
            string sqlText = "SELECT * From MyContact  WITH (NOLOCK) WHERE ResourceId =@ResourceId AND CustomerId = @CustomerId AND ContactId = @ContactId ";

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpsdb, sqlText))
            {
                cmd.Connection = cnn;
                cpsdb.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                cpsdb.AddInParameter(cmd, "@CustomerId", DbType.Guid, sCustomerId);
                cpsdb.AddInParameter(cmd, "@ContactId", DbType.Guid, contactId);
                // ExecuteScalar returns the first column of the first matching row, or null when
                // no row matches.
                obj = cmd.ExecuteScalar();
            }
            cnn.Close();
            // A duplicate counts as found only when a row exists and its first column is not NULL.
            // For example, no match gives null, so the method returns false.
            if (obj != null && obj != DBNull.Value)
            { found = true; }

            return found;
        }
    }
}
