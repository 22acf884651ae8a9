/*
 * Represents one row of the KBAttachment table as a CSLA child object owned by a
 * SupportKnowledgeEntity. A new child gets its key and KBId from the parent in Child_Create, while
 * an existing one is filled column by column from a shared reader in Child_Fetch. Validation rules
 * come from metadata plus a fixed set of string rules, added in AddBusinessRules. On save, the
 * parent's data portal calls Child_Insert, Child_Update or Child_DeleteSelf. Each of these builds
 * one parameterised SQL statement keyed by AttachmentId.
 */
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Xml.Linq;
using Albezo.CommonServices.BO.Globalization;
using System.Data.Common;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.SupportKnowledge
{
    #region SupportKnowledgeAttachmentEntity

    [Serializable]
    public class SupportKnowledgeAttachmentEntity : CPBusinessBase<SupportKnowledgeAttachmentEntity>
    {
        #region Business Properties

        /// <summary>
        /// Read-only outside this class. It is set only through LoadProperty in Child_Create or
        /// Child_Fetch, and it is the WHERE key for update and delete.
        /// </summary>
        public static readonly PropertyInfo<Guid> AttachmentIdProperty = RegisterProperty<Guid>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<Guid>("AttachmentId"));
        public Guid AttachmentId
        {
            get { return GetProperty(AttachmentIdProperty); }
        }

        /// <summary>
        /// Key of the owning knowledge entry. It is copied from the parent on create and written on
        /// both insert and update, so the parent's KBId must be set before the child is created.
        /// </summary>
        public static readonly PropertyInfo<Guid> KBIdProperty = RegisterProperty<Guid>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<Guid>("KBId"));
        public Guid KBId
        {
            get { return GetProperty(KBIdProperty); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<string>("Description"));
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        public static readonly PropertyInfo<string> FileNameProperty = RegisterProperty<string>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<string>("FileName"));
        public string FileName
        {
            get { return GetProperty(FileNameProperty); }
            set { SetProperty(FileNameProperty, value); }
        }

        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<string>("Name"));
        public string Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        /// <summary>
        /// The default SmartDate treats an empty value as DateTime.MinValue, so an unsaved date
        /// compares as the earliest. The database fills this column with Getdate() on insert, and
        /// nothing here reloads it, so the in-memory value stays empty after a save.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<SmartDate>("CreatedOn", new SmartDate(SmartDate.EmptyValue.MinValue)));
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// Carries the user id plus display names when fetched. Insert and update write only its
        /// Id, taken from the logged-in user rather than from whatever a caller set.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> CreatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CreatedBy);
        public IdentityField<Guid?> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<SmartDate>("UpdatedOn", new SmartDate(SmartDate.EmptyValue.MinValue)));
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        public static readonly PropertyInfo<string> FileExtensionProperty = RegisterProperty<string>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<string>("FileExtension"));
        public string FileExtension
        {
            get { return GetProperty(FileExtensionProperty); }
            set { SetProperty(FileExtensionProperty, value); }
        }

        public static readonly PropertyInfo<bool> SharedProperty = RegisterProperty<bool>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<bool>("Shared"));
        public bool Shared
        {
            get { return GetProperty(SharedProperty); }
            set { SetProperty(SharedProperty, value); }
        }

        /// <summary>
        /// Raw file content. It is sent whole as a Binary parameter on every insert and update,
        /// even when only the name or description changed.
        /// </summary>
        public static readonly PropertyInfo<byte[]> AttachmentProperty = RegisterProperty<byte[]>(typeof(SupportKnowledgeAttachmentEntity), new PropertyInfo<byte[]>("Attachment"));
        public byte[] Attachment
        {
            get { return GetProperty(AttachmentProperty); }
            set { SetProperty(AttachmentProperty, value); }
        }

        #endregion

        #region Rules

        /// <summary>
        /// CSLA calls this once per type, so the rules added here apply to every instance. Base
        /// rules are added first.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            MobileList<string> moduleList = new MobileList<string>();
            moduleList.Add("99999");
            moduleList.Add("99998");

            // Loads page content and metadata for the two module codes. Either result can be null,
            // and AddRules checks each one separately.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(moduleList, "");
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        /// <summary>
        /// Metadata rules are added whenever metadata exists. The four fixed string rules depend
        /// only on page content being present, so with null page content Name is not required at
        /// all.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            if (pc != null)
            {
                BusinessRules.AddRule(new StringRequiredRule(NameProperty, "X-Attachment Name"));
                // Lengths count characters: a Name of 510 characters passes and one of 511 breaks
                // the rule. FileExtension allows at most 20.
                BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, "X-Attachment Name", 510));
                BusinessRules.AddRule(new StringMaxLengthRule(FileNameProperty, "X-Attachment File Name", 510));
                BusinessRules.AddRule(new StringMaxLengthRule(FileExtensionProperty, "X-Attachment File Extension", 20));
            }
        }

        #endregion

        #region Child Create

        /// <summary>
        /// Reached through DataPortal.CreateChild from the list. criteria.Value is the parent
        /// entity, so a null parent fails when its KBId is read.
        /// </summary>
        protected void Child_Create(SingleCriteria<SupportKnowledgeAttachmentEntity, SupportKnowledgeEntity> criteria)
        {
            InitializeIdentityFields();
            // The key is generated here rather than by the database, so the new row's id is
            // already known when Child_Insert runs.
            LoadProperty(AttachmentIdProperty, Guid.NewGuid());
            LoadProperty(KBIdProperty, criteria.Value.KBId);

            // LoadProperty skips rules, so they are checked explicitly. A fresh child with no Name
            // therefore starts invalid whenever the required rule was added.
            BusinessRules.CheckRules();
        }

        #endregion

        #region Child Fetch

        internal static SupportKnowledgeAttachmentEntity GetRequestAttachmentEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<SupportKnowledgeAttachmentEntity>(reader);
        }

        /// <summary>
        /// Reads the row the list's loop has already advanced to and never calls Read itself, so
        /// the reader must be positioned on a row.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            LoadProperty(AttachmentIdProperty, reader.GetGuid("AttachmentId"));
            LoadProperty(KBIdProperty, reader.GetGuid("KBId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(SharedProperty, reader.GetBoolean("Shared"));
            LoadProperty(FileNameProperty, reader.GetString("FileName"));
            // This is a direct cast rather than a typed getter, so a null Attachment column fails
            // the cast to byte[].
            LoadProperty<byte[]>(AttachmentProperty, (byte[])reader["Attachment"]);
            // Passes the property's current EmptyIsMin flag, which is true from the registered
            // default. A null column then becomes an empty date treated as the minimum.
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn", CreatedOn.EmptyIsMin));
            LoadProperty(CreatedByProperty, reader.GetNullableIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn", UpdatedOn.EmptyIsMin));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(FileExtensionProperty, reader.GetString("FileExtension"));

            // Rules are rechecked because LoadProperty skipped them, so stored data that breaks a
            // rule shows as invalid straight after the fetch.
            BusinessRules.CheckRules();
        }

        #endregion

        #region Child Insert/Update

        /// <summary>
        /// Called during the parent's save with its connection. The command is attached to that
        /// connection instead of opening its own.
        /// </summary>
        protected void Child_Insert(SupportKnowledgeEntity supportKnowledge, SqlConnection connection)
        {
            // GlobalContext must hold LoggedInUser as a Guid string, or this throws before any SQL
            // runs. On insert, creator and updater are the same user.
            LoadProperty(CreatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sqlStatement = new StringBuilder();
            sqlStatement.Append("INSERT INTO KBAttachment (");
            sqlStatement.Append("            KBId, ");
            sqlStatement.Append("            AttachmentId, ");
            sqlStatement.Append("            Name, ");
            sqlStatement.Append("            [Description], ");
            sqlStatement.Append("            Shared, ");
            sqlStatement.Append("            [FileName], ");
            sqlStatement.Append("            Attachment, ");
            sqlStatement.Append("            CreatedOn, ");
            sqlStatement.Append("            CreatedBy, ");
            sqlStatement.Append("            UpdatedOn, ");
            sqlStatement.Append("            UpdatedBy, ");
            sqlStatement.Append("            FileExtension) ");
            // CreatedOn and UpdatedOn take the server clock through Getdate(), so no parameters
            // are bound for them.
            sqlStatement.Append("VALUES     (@KBId,@AttachmentId,@Name,@Description,@Shared,@FileName,@Attachment,Getdate(),@CreatedBy,Getdate(),@UpdatedBy,@FileExtension)");


            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
            {
                command.Connection = connection;
                db.AddInParameter(command, "@AttachmentId", DbType.Guid, ReadProperty(AttachmentIdProperty));
                db.AddInParameter(command, "@KBId", DbType.Guid, ReadProperty(KBIdProperty));
                db.AddInParameter(command, "@Name", DbType.String, ReadProperty(NameProperty));
                db.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(command, "@Shared", DbType.Boolean, ReadProperty(SharedProperty));
                db.AddInParameter(command, "@FileName", DbType.String, ReadProperty(FileNameProperty));
                db.AddInParameter(command, "@Attachment", DbType.Binary, ReadProperty(AttachmentProperty));
                db.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                db.AddInParameter(command, "@FileExtension", DbType.String, ReadProperty(FileExtensionProperty));

                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Rewrites every column except CreatedOn and CreatedBy, which are absent from SET and keep
        /// their inserted values. UpdatedBy is replaced with the current user first.
        /// </summary>
        protected void Child_Update(SupportKnowledgeEntity request, SqlConnection connection)
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sqlStatement = new StringBuilder();
            sqlStatement.Append("UPDATE KBAttachment ");
            sqlStatement.Append("SET    KBId = @KBId, ");
            sqlStatement.Append("       Name = @Name, ");
            sqlStatement.Append("       [Description] = @Description, ");
            sqlStatement.Append("       Shared = @Shared, ");
            sqlStatement.Append("       [FileName] = @FileName, ");
            sqlStatement.Append("       Attachment = @Attachment, ");
            sqlStatement.Append("       UpdatedOn = Getdate(), ");
            sqlStatement.Append("       UpdatedBy = @UpdatedBy, ");
            sqlStatement.Append("       FileExtension = @FileExtension ");
            // If no row has this AttachmentId, the statement changes nothing, and the affected-row
            // count is not checked.
            sqlStatement.Append("WHERE  AttachmentId = @AttachmentId");


            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
            {
                command.Connection = connection;
                db.AddInParameter(command, "@AttachmentId", DbType.Guid, ReadProperty(AttachmentIdProperty));
                db.AddInParameter(command, "@KBId", DbType.Guid, ReadProperty(KBIdProperty));
                db.AddInParameter(command, "@Name", DbType.String, ReadProperty(NameProperty));
                db.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(command, "@Shared", DbType.Boolean, ReadProperty(SharedProperty));
                db.AddInParameter(command, "@FileName", DbType.String, ReadProperty(FileNameProperty));
                db.AddInParameter(command, "@Attachment", DbType.Binary, ReadProperty(AttachmentProperty));
                db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                db.AddInParameter(command, "@FileExtension", DbType.String, ReadProperty(FileExtensionProperty));

                command.ExecuteNonQuery();
            }
        }

        #endregion

        #region Child DeleteSelf

        /// <summary>
        /// Unlike insert and update, no connection is assigned here. db.ExecuteNonQuery supplies
        /// the connection through the database object itself.
        /// </summary>
        protected void Child_DeleteSelf(SupportKnowledgeEntity parent)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sqlStatement = new StringBuilder();
            sqlStatement.Append("DELETE FROM [KBAttachment] ");
            sqlStatement.Append("WHERE       AttachmentId = @AttachmentId");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
            {
                db.AddInParameter(command, "@AttachmentId", DbType.Guid, ReadProperty(AttachmentIdProperty));
                db.ExecuteNonQuery(command);
            }
        }

        #endregion
    }

    #endregion
}
