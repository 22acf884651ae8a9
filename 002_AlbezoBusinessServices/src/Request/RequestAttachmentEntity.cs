/*
 * Represents one attachment on a request. It holds the file bytes, name and description, the
 * owning request, customer, engagement and workflow step ids, and audit and creator fields.
 * Validation rules come from a loader command that returns metadata and page content. A new child
 * takes its key from a fresh Guid and its owner ids from the parent request; a fetched child is
 * filled from the current reader row. Insert, update and delete run SQL text on a connection the
 * caller owns and keep it open. Child_Create and Child_Fetch must reset the identity fields before
 * anything reads them.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Rules;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    ///CPF 1.0 Generated Code
    ///<summary>
    ///Business object for RequestAttachment. 
    ///</summary>
    [Serializable]
    public class RequestAttachmentEntity : Albezo.CommonServices.BO.CPBusinessBase<RequestAttachmentEntity>
    {
        #region CPBase generated code

        #region Business Methods

        /// <summary>
        ///Request Id
        ///</summary>
        public static readonly PropertyInfo<System.Guid> RequestIdProperty = RegisterProperty<System.Guid>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Guid>("RequestId"));

        /// <summary>
        /// Read access to the RequestId property
        ///</summary>
        public System.Guid RequestId
        {
            // There is no setter, so the request id only changes through LoadProperty in
            // Child_Create (from the parent) or Child_Fetch (from the row).
            get { return GetProperty(RequestIdProperty); }
        }
    

        /// <summary>
        ///Customer Id
        ///</summary>
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Guid>("CustomerId"));

        /// <summary>
        /// Read/Write access to the CustomerId property
        ///</summary>
        public System.Guid CustomerId
        {
            // In Child_Create this starts as the parent request's CustomerId.Id, but callers may
            // overwrite it, and Child_Update writes the new value back.
            get { return GetProperty(CustomerIdProperty); }
            // SetProperty marks the object dirty and runs any rules attached to this property.
            set { SetProperty(CustomerIdProperty, value); }
        }
    

        /// <summary>
        ///Engagement Id
        ///</summary>
        public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Guid>("EngagementId"));

        /// <summary>
        /// Read/Write access to the EngagementId property
        ///</summary>
        public System.Guid EngagementId
        {
            // This is copied from the parent's EngagementId.Id on create, and Child_Update writes
            // it to the row in full.
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }
    

        /// <summary>
        ///Request Attachment Id
        ///</summary>
        public static readonly PropertyInfo<System.Guid> AttachmentIdProperty = RegisterProperty<System.Guid>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Guid>("AttachmentId"));

        /// <summary>
        /// Read access to the AttachmentId property
        ///</summary>
        public System.Guid AttachmentId
        {
            // This is the row key. Child_Update and Child_DeleteSelf match on it in their WHERE
            // clause, and Child_Create gives each new child a fresh Guid.
            get { return GetProperty(AttachmentIdProperty); }
        }
    

        /// <summary>
        ///Name
        ///</summary>
        public static readonly PropertyInfo<System.String> NameProperty = RegisterProperty<System.String>(typeof(RequestAttachmentEntity), new PropertyInfo<System.String>("Name"));

        /// <summary>
        /// Read/Write access to the Name property
        ///</summary>
        public System.String Name
        {
            // When page content was loaded, this must be non-empty and at most 255 characters.
            // Otherwise only metadata rules apply.
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }
    

        /// <summary>
        ///Description
        ///</summary>
        public static readonly PropertyInfo<System.String> DescriptionProperty = RegisterProperty<System.String>(typeof(RequestAttachmentEntity), new PropertyInfo<System.String>("Description"));

        /// <summary>
        /// Read/Write access to the Description property
        ///</summary>
        public System.String Description
        {
            // No rule in AddRules limits the description, so only metadata rules or the column
            // itself constrain it.
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
    

        /// <summary>
        ///Shared
        ///</summary>
        public static readonly PropertyInfo<System.Boolean> SharedProperty = RegisterProperty<System.Boolean>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Boolean>("Shared"));

        /// <summary>
        /// Read/Write access to the Shared property
        ///</summary>
        public System.Boolean Shared
        {
            // This is stored in the Shared column as a DbType.Boolean parameter on insert and
            // update.
            get { return GetProperty(SharedProperty); }
            set { SetProperty(SharedProperty, value); }
        }
    

        /// <summary>
        ///File Name
        ///</summary>
        public static readonly PropertyInfo<System.String> FileNameProperty = RegisterProperty<System.String>(typeof(RequestAttachmentEntity), new PropertyInfo<System.String>("FileName"));

        /// <summary>
        /// Read/Write access to the FileName property
        ///</summary>
        public System.String FileName
        {
            // When page content was loaded, this is limited to 255 characters.
            get { return GetProperty(FileNameProperty); }
            set { SetProperty(FileNameProperty, value); }
        }
    

        /// <summary>
        ///Attachment
        ///</summary>
        public static readonly PropertyInfo<byte[]> AttachmentProperty = RegisterProperty<byte[]>(typeof(RequestAttachmentEntity), new PropertyInfo<byte[]>("Attachment"));

        /// <summary>
        /// Read/Write access to the Attachment property
        ///</summary>
        public byte[] Attachment
        {
            // The whole file content is held in memory and sent as a DbType.Binary parameter on
            // every insert and update, even when only other fields changed.
            get { return GetProperty(AttachmentProperty); }
            set { SetProperty(AttachmentProperty, value); }
        }
    

        /// <summary>
        ///Created On
        ///</summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(typeof(RequestAttachmentEntity), new PropertyInfo<SmartDate>("CreatedOn", new SmartDate(SmartDate.EmptyValue.MinDate)));

        /// <summary>
        /// Read access to the CreatedOn property
        ///</summary>
        public SmartDate CreatedOn
        {
            // This defaults to SmartDate's minimum date. Child_Insert lets SQL Server set the
            // column with Getdate() and does not read it back, so a newly inserted object keeps
            // the default until it is fetched again.
            get { return GetProperty(CreatedOnProperty); }
        }
    

        /// <summary>
        ///Created By
        ///</summary>
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(typeof(RequestAttachmentEntity), new PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>("CreatedBy"));

        /// <summary>
        /// Read access to the CreatedBy property
        ///</summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CreatedBy
        {
            // After InitializeReferenceTypeProperties this holds an identity with Guid.Empty.
            // Child_Insert replaces it with the logged-in user before writing.
            get { return GetProperty(CreatedByProperty); }
        }
    

        /// <summary>
        ///Updated On
        ///</summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(typeof(RequestAttachmentEntity), new PropertyInfo<SmartDate>("UpdatedOn", new SmartDate(SmartDate.EmptyValue.MinDate)));

        /// <summary>
        /// Read access to the UpdatedOn property
        ///</summary>
        public SmartDate UpdatedOn
        {
            // Both insert and update set the column with Getdate(), and neither loads the value
            // back into this property.
            get { return GetProperty(UpdatedOnProperty); }
        }
    

        /// <summary>
        ///Updated By
        ///</summary>
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>> UpdatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(typeof(RequestAttachmentEntity), new PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>("UpdatedBy"));

        /// <summary>
        /// Read access to the UpdatedBy property
        ///</summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>> UpdatedBy
        {
            // This starts as an identity with a null id. Child_Insert and Child_Update restamp it
            // with the logged-in user before the SQL runs.
            get { return GetProperty(UpdatedByProperty); }
        }
    

        /// <summary>
        ///File Extension
        ///</summary>
        public static readonly PropertyInfo<System.String> FileExtensionProperty = RegisterProperty<System.String>(typeof(RequestAttachmentEntity), new PropertyInfo<System.String>("FileExtension"));

        /// <summary>
        /// Read/Write access to the FileExtension property
        ///</summary>
        public System.String FileExtension
        {
            // When page content was loaded, this is limited to 10 characters.
            get { return GetProperty(FileExtensionProperty); }
            set { SetProperty(FileExtensionProperty, value); }
        }
    

        /// <summary>
        ///Workflow Step Id
        ///</summary>
        public static readonly PropertyInfo<System.Guid> WFStepIdProperty = RegisterProperty<System.Guid>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Guid>("WFStepId"));

        /// <summary>
        /// Read/Write access to the WFStepId property
        ///</summary>
        public System.Guid WFStepId
        {
            // Written on insert and update like the other writable Guid fields, with no rule on it
            // from AddRules.
            get { return GetProperty(WFStepIdProperty); }
            set { SetProperty(WFStepIdProperty, value); }
        }
    

        /// <summary>
        ///Creator Type
        ///</summary>
        public static readonly PropertyInfo<CreatorTypeEnum> CreatorTypeProperty = RegisterProperty<CreatorTypeEnum>(typeof(RequestAttachmentEntity), new PropertyInfo<CreatorTypeEnum>("CreatorType"));

        /// <summary>
        /// Read access to the CreatorType property
        ///</summary>
        public CreatorTypeEnum CreatorType
        {
            // This is only ever set in Child_Fetch, by casting the integer CreatorType column.
            // Neither Child_Insert nor Child_Update writes that column.
            get { return GetProperty(CreatorTypeProperty); }
        }
    

        /// <summary>
        ///Customer portal access
        ///</summary>
        public static readonly PropertyInfo<System.Boolean> CustomerAccessProperty = RegisterProperty<System.Boolean>(typeof(RequestAttachmentEntity), new PropertyInfo<System.Boolean>("CustomerAccess"));

        /// <summary>
        /// Read access to the CustomerAccess property
        ///</summary>
        public System.Boolean CustomerAccess
        {
            // This is only loaded in Child_Fetch. It appears in neither the INSERT column list nor
            // the UPDATE SET clause, so changes never persist from here.
            get { return GetProperty(CustomerAccessProperty); }
        }

        #endregion

        #region Validation Rules

        /// <summary>
        /// Adds the base rules first, then asks BusinessRulesLoaderCommand for page content and
        /// metadata for the two listed language ids, and hands both results to AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // A CSLA MobileList holds the ids, so the list can travel through the data portal as
            // the command's argument.
            Csla.Core.MobileList<string> languageIds = new Csla.Core.MobileList<string>();

            languageIds.Add("99999");
            languageIds.Add("99998"); // X-translation language 
            // Called with an empty second argument. Either returned part may be null, and AddRules
            // checks each one separately.
            var loader = BusinessRulesLoaderCommand.Execute(languageIds, "");
            AddRules(loader.PageContent, loader.MetaData);
        }

        /// <summary>
        /// Adds all the rules for the business object. You should only call AddRules if you use a standard rule loader.
        /// </summary>
        private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            //CPF 3.0 V2 MetaData Rules
            if (metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager);

            // The four hard-coded string rules are added only when page content came back. With
            // null page content, Name is not even required unless the metadata adds such a rule.
            if (pc != null)
            {
                // The second argument is the display label used in the rule's message. Name must
                // be non-empty here and must also fit 255 characters on the next line.
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.StringRequiredRule(NameProperty, "X-Attachment Name"));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.StringMaxLengthRule(NameProperty, "X-Attachment Name", 255));
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.StringMaxLengthRule(FileNameProperty, "X-Attachment File Name", 255));
                // A 10-character limit on the extension, for example ".docx" (5) passes and a
                // string of 11 characters breaks the rule.
                BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.StringMaxLengthRule(FileExtensionProperty, "X-Attachment File Extension", 10));
            }
        }
        #endregion

        #region Inherited Methods

        /// <summary>
        /// Initializes the properties of reference objects. 
        /// Called in Child_Create and Child_Fetch.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            // Gives CreatedBy a non-null identity holding Guid.Empty, so reads before insert or
            // fetch don't meet a null.
            LoadProperty(CreatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>(System.Guid.Empty));
            // UpdatedBy starts as a nullable identity with a null id. Child_Insert and
            // Child_Update later replace it with the current user.
            LoadProperty(UpdatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>(null, true));
        }

        /// <summary>
        ///	Initializes a new <see cref="RequestAttachmentEntity"/> child for the request passed in the criteria.
        ///  </summary>
        protected void Child_Create(SingleCriteria<RequestAttachmentEntity, Albezo.BusinessServices.Request.RequestEntity> criteria)
        {
            // This runs before the keys are loaded, so the two identity fields exist before
            // BusinessRules.CheckRules at the end of this method.
            InitializeReferenceTypeProperties();
            // A client-side Guid becomes the row key. Child_Insert sends it as @AttachmentId, so
            // the database does not generate it.
            LoadProperty<System.Guid>(AttachmentIdProperty, Guid.NewGuid());
            // The criteria value is the parent RequestEntity. A null value makes this line throw
            // before any id is copied.
            LoadProperty<System.Guid>(RequestIdProperty, criteria.Value.RequestId);
            // CustomerId and EngagementId on the parent are identity fields, so their Id values
            // are unwrapped into plain Guids.
            LoadProperty<System.Guid>(CustomerIdProperty, criteria.Value.CustomerId.Id);
            LoadProperty<System.Guid>(EngagementIdProperty, criteria.Value.EngagementId.Id);

            // Runs all rules straight away, so a fresh child with an empty Name already shows its
            // broken rules before the user edits it.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Passes the reader to the data portal as the fetch argument. The caller must already have
        /// moved the reader to a row, as the list's Child_Fetch does with Read().
        /// </summary>
        internal static RequestAttachmentEntity GetRequestAttachmentEntity(Csla.Data.SafeDataReader reader)
        {
            return DataPortal.FetchChild<RequestAttachmentEntity>(reader);
        }
        
        /// <summary>
        /// Loads a <see cref="RequestAttachmentEntity"/> object from the current row of the passed in data reader. 
        ///  </summary>
        protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
        {
            // Resets the identity fields first, so any values left from an earlier load are
            // replaced before the row is read.
            InitializeReferenceTypeProperties();

            LoadProperty(RequestIdProperty, reader.GetGuid("RequestId"));
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(AttachmentIdProperty, reader.GetGuid("AttachmentId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(SharedProperty, reader.GetBoolean("Shared"));
            LoadProperty(FileNameProperty, reader.GetString("FileName"));
            // The binary column is read through the indexer and cast to a byte array, so the row
            // must hold binary data in Attachment.
            LoadProperty(AttachmentProperty, (Byte[])reader["Attachment"]);
            // The empty-is-min flag is taken from the property's current value, so an empty
            // database date maps to the same minimum date used as the default.
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn", CreatedOn.EmptyIsMin));
            // The identity field is built from three columns, the id plus CreatedByName and
            // CreatedByAlternateName. The query feeding this reader must return all three.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn", UpdatedOn.EmptyIsMin));
            // The nullable variant allows a row whose UpdatedBy id is null, together with its two
            // name columns.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(FileExtensionProperty, reader.GetString("FileExtension"));
            LoadProperty(WFStepIdProperty, reader.GetGuid("WFStepId"));
            // The stored integer is cast straight to the enum: 1 gives Resource and 2 gives
            // Contact. Any other integer is kept as an unnamed enum value without error.
            LoadProperty(CreatorTypeProperty, (CreatorTypeEnum)reader.GetInt32("CreatorType"));
            LoadProperty(CustomerAccessProperty, reader.GetBoolean("CustomerAccess"));

            //V3 DataPortal_Fetch business rules
            BusinessRules.CheckRules();
        }
        
        /// <summary>
        /// Inserts a new <see cref="RequestAttachmentEntity"/> object in the database. The caller of this method is not responsible for disposing the passed in SqlConnection.
        /// </summary>
        protected void Child_Insert(SqlConnection connection)
        {
            // Both audit identities use the logged-in user's id from GlobalContext. A missing key
            // throws on ToString, and text that is not a Guid makes the Guid constructor throw,
            // before any SQL runs.
            LoadProperty(CreatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            // The database object only builds the command and adds parameters. The connection
            // comes from the caller, and this method neither opens nor disposes it.
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder();
            commandText.Append("INSERT INTO RequestAttachment ");
            commandText.Append("           (RequestId, ");
            commandText.Append("            CustomerId, ");
            commandText.Append("            EngagementId, ");
            commandText.Append("            AttachmentId, ");
            commandText.Append("            Name, ");
            commandText.Append("            [Description], ");
            commandText.Append("            Shared, ");
            commandText.Append("            [FileName], ");
            commandText.Append("            Attachment, ");
            commandText.Append("            CreatedOn, ");
            commandText.Append("            CreatedBy, ");
            commandText.Append("            UpdatedOn, ");
            commandText.Append("            UpdatedBy, ");
            commandText.Append("            FileExtension, ");
            commandText.Append("            WFStepId) ");
            // CreatedOn and UpdatedOn take the server's Getdate(), not the property values.
            // CreatorType and CustomerAccess are not in the column list.
            commandText.Append("VALUES     (@RequestId,@CustomerId,@EngagementId,@AttachmentId,@Name,@Description,@Shared,@FileName,@Attachment,Getdate(),@CreatedBy,Getdate(),@UpdatedBy,@FileExtension,@WFStepId)");
            // The using block disposes only the command, leaving the caller's connection open for
            // the sibling children saved after this one.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                // The command is bound to the caller's connection, so the insert runs wherever
                // that connection is enlisted.
                dbCommand.Connection = connection;
                db.AddInParameter(dbCommand, "@AttachmentId", DbType.Guid, ReadProperty(AttachmentIdProperty));
                db.AddInParameter(dbCommand, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
                db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(dbCommand, "@Shared", DbType.Boolean, ReadProperty(SharedProperty));
                db.AddInParameter(dbCommand, "@FileName", DbType.String, ReadProperty(FileNameProperty));
                db.AddInParameter(dbCommand, "@Attachment", DbType.Binary, ReadProperty(AttachmentProperty));
                // CreatedBy sends the plain Id, while UpdatedBy on the next line sends DBValue,
                // because its identity holds a nullable Guid.
                db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(dbCommand, "@FileExtension", DbType.String, ReadProperty(FileExtensionProperty));
                db.AddInParameter(dbCommand, "@WFStepId", DbType.Guid, ReadProperty(WFStepIdProperty));

                // The affected-row count is discarded, and SQL errors such as a duplicate
                // AttachmentId propagate to the caller.
                dbCommand.ExecuteNonQuery();
                return;
            }
        }

        /// <summary>
        /// Updates in the database all changes made to the <see cref="RequestAttachmentEntity"/> object. The caller of this method is not responsible for disposing the passed in SqlConnection.
        /// </summary>
        protected void Child_Update(SqlConnection connection)
        {
            // Only UpdatedBy is restamped with the current user. CreatedBy and CreatedOn are left
            // out of the SET clause, so the original audit values remain.
            LoadProperty(UpdatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<System.Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder();
            commandText.Append("UPDATE RequestAttachment ");
            commandText.Append("SET    RequestId = @RequestId, ");
            commandText.Append("       CustomerId = @CustomerId, ");
            commandText.Append("       EngagementId = @EngagementId, ");
            commandText.Append("       Name = @Name, ");
            commandText.Append("       [Description] = @Description, ");
            commandText.Append("       Shared = @Shared, ");
            commandText.Append("       [FileName] = @FileName, ");
            commandText.Append("       Attachment = @Attachment, ");
            commandText.Append("       UpdatedOn = Getdate(), ");
            commandText.Append("       UpdatedBy = @UpdatedBy, ");
            commandText.Append("       FileExtension = @FileExtension, ");
            commandText.Append("       WFStepId = @WFStepId ");
            // The WHERE clause matches the row on AttachmentId alone, while RequestId, CustomerId
            // and EngagementId are overwritten from the object's current values.
            commandText.Append("WHERE  AttachmentId = @AttachmentId");
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                dbCommand.Connection = connection;
                db.AddInParameter(dbCommand, "@AttachmentId", DbType.Guid, ReadProperty(AttachmentIdProperty));
                db.AddInParameter(dbCommand, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
                db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(dbCommand, "@Shared", DbType.Boolean, ReadProperty(SharedProperty));
                db.AddInParameter(dbCommand, "@FileName", DbType.String, ReadProperty(FileNameProperty));
                db.AddInParameter(dbCommand, "@Attachment", DbType.Binary, ReadProperty(AttachmentProperty));
                // This passes DBValue of the UpdatedBy identity, which Child_Update set to the
                // current user just above.
                db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(dbCommand, "@FileExtension", DbType.String, ReadProperty(FileExtensionProperty));
                db.AddInParameter(dbCommand, "@WFStepId", DbType.Guid, ReadProperty(WFStepIdProperty));

                // The returned count is ignored, so an AttachmentId that matches no row updates
                // nothing and raises no error.
                dbCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Deletes the <see cref="RequestAttachmentEntity"/> object from database. The caller of this method is not responsible for disposing the passed in SqlConnection.
        /// </summary>
        protected void Child_DeleteSelf(SqlConnection connection)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            commandText.Append("DELETE FROM [RequestAttachment] ");
            commandText.Append("WHERE       AttachmentId = @AttachmentId");
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                // The parameter is added before the connection is assigned, and both are in place
                // before the command executes, so this order has no effect.
                db.AddInParameter(dbCommand, "@AttachmentId", DbType.Guid, ReadProperty(AttachmentIdProperty));
                dbCommand.Connection = connection;
                // Unlike insert and update, this runs through the database object's
                // ExecuteNonQuery rather than directly on the command.
                db.ExecuteNonQuery(dbCommand);
            }
        }

        /// <summary>
        /// Do not use to create a Csla object. Use DataPortal.Create instead.
        /// </summary>
        public RequestAttachmentEntity() {/* Use factory methods and do not use direct creation. */}

        #endregion

        #endregion // CPBase generated code

        #region CPBase extended code
        /// <summary>
        /// Mirrors the integer CreatorType column read in Child_Fetch, with Resource stored as 1
        /// and Contact as 2.
        /// </summary>
        public enum CreatorTypeEnum
        {
            Resource = 1,
            Contact = 2
        }
        #endregion CPBase extended code
    }
}
