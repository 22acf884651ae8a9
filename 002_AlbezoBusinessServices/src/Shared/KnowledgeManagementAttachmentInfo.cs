/*
 * Read-only record for one knowledge management attachment: its id, title, file name and
 * descriptions, plus who created and last updated it and when. Each value is a CSLA managed
 * property with only a getter, so callers cannot change it after load. GetItem passes the current
 * row of a CPSafeDataReader to the data portal, which calls Child_Fetch to copy that row's columns
 * into the properties. The caller owns the reader and must already have moved it onto the row
 * before calling.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using System;

namespace Albezo.BusinessServices.Shared
{
    [Serializable()]
    public class KnowledgeManagementAttachmentInfo : CPReadOnlyBase<KnowledgeManagementAttachmentInfo>
    {
        /// <summary>
        /// Property registrations are static, so each runs once per type, and the lambda names the
        /// getter that this metadata backs.
        /// </summary>
        public static readonly PropertyInfo<Guid> AttachmentIdProperty = RegisterProperty<System.Guid>(p => p.AttachmentId);
        /// <summary>
        /// Gets the AttachmentId value.
        /// </summary>
        public Guid AttachmentId
        {
            get { return GetProperty(AttachmentIdProperty); }
        }

        public static readonly PropertyInfo<String> TitleProperty = RegisterProperty<System.String>(p => p.Title);
        /// <summary>
        /// Gets the Title value.
        /// </summary>
        public String Title
        {
            get { return GetProperty(TitleProperty); }
        }

        public static readonly PropertyInfo<String> FileNameProperty = RegisterProperty<System.String>(p => p.FileName);
        /// <summary>
        /// Gets the FileName value.
        /// </summary>
        public String FileName
        {
            get { return GetProperty(FileNameProperty); }
        }

        public static readonly PropertyInfo<String> FileDescriptionProperty = RegisterProperty<System.String>(p => p.FileDescription);
        /// <summary>
        /// Gets the FileDescription value.
        /// </summary>
        public String FileDescription
        {
            get { return GetProperty(FileDescriptionProperty); }
        }

        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<System.String>(p => p.Description);
        /// <summary>
        /// Gets the Description value.
        /// </summary>
        public String Description
        {
            get { return GetProperty(DescriptionProperty); }
        }

        /// <summary>
        /// CreatedBy carries a non-nullable Guid id, while UpdatedBy below uses Guid? and UpdatedOn
        /// is a nullable SmartDate.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets the CreatedBy value.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }

        public static readonly PropertyInfo<Csla.SmartDate> CreatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets the CreatedOn value.
        /// </summary>
        public Csla.SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets the UpdatedBy value.
        /// </summary>
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        public static readonly PropertyInfo<Csla.SmartDate?> UpdatedOnProperty = RegisterProperty<Csla.SmartDate?>(p => p.UpdatedOn);
        /// <summary>
        /// Gets the UpdatedOn value.
        /// </summary>
        public Csla.SmartDate? UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        internal static KnowledgeManagementAttachmentInfo NewList()
        {
            return new KnowledgeManagementAttachmentInfo();
        }

        /// <summary>
        /// The reader is not advanced here; whichever row is current gets mapped, which is why the
        /// list's loop calls Read before each GetItem.
        /// </summary>
        internal static KnowledgeManagementAttachmentInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<KnowledgeManagementAttachmentInfo>(reader);
        }

        /// <summary>
        /// Loads the item from the data reader.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // LoadProperty sets values without authorization or rule checks, which this object
            // needs because its properties have no setters. Column names are matched exactly as
            // written: the created-by columns are lower case and the updated-by columns mixed
            // case, so a renamed result column has to be renamed in the matching call here too.
            LoadProperty(AttachmentIdProperty, reader.GetGuid("attachmentid"));
            LoadProperty(FileNameProperty, reader.GetString("filename"));
            LoadProperty(FileDescriptionProperty, reader.GetString("filedescription"));
            LoadProperty(DescriptionProperty, reader.GetString("description"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("createdby", "name", "alternatename"));
            LoadProperty(TitleProperty, reader.GetString("title"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("createdon"));
            // The updated-by identity is built from three separate columns (id, name, alternate
            // name) through the nullable counterpart of the created-by reader call.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedById", "UpdatedByName", "UpdatedByAltName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
        }
        
    }
}
