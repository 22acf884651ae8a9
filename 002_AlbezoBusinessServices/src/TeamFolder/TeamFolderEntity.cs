/*
 * Holds one team folder row as a child business object that is only filled from a data reader. The
 * owning list calls GetItem for each row, the data portal routes that to Child_Fetch, and
 * Child_Fetch resets identity defaults and then has Fetch copy every column into the registered
 * properties. Each public property reads and writes through its static PropertyInfo field.
 * CreatedBy, UpdatedBy and Unread have no setter, so only the fetch gives them values.
 */
using System;
using System.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.TeamFolder
{
    [Serializable()]
    public class TeamFolderEntity : CPBusinessBase<TeamFolderEntity>
    {
        #region Business Methods

        public Guid TeamFolderId
        {
            get { return GetProperty(TeamFolderIdProperty); }
            set { SetProperty(TeamFolderIdProperty, value); }
        }
        public String Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }
        public String Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
        public IdentityField<Guid?> LeaderId
        {
            get { return GetProperty(LeaderIdProperty); }
            set { SetProperty(LeaderIdProperty, value); }
        }
        public String EntityType
        {
            get { return GetProperty(EntityTypeProperty); }
            set { SetProperty(EntityTypeProperty, value); }
        }
        public Guid? EntityId
        {
            get { return GetProperty(EntityIdProperty); }
            set { SetProperty(EntityIdProperty, value); }
        }
        public Boolean Public
        {
            get { return GetProperty(PublicProperty); }
            set { SetProperty(PublicProperty, value); }
        }
        public Boolean Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }
        /// <summary>
        /// Read-only to callers; the value comes from the CreatedBy column together with its name
        /// and alternate-name columns during Fetch.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        /// <summary>
        /// Count supplied by the query for the current row; it has no setter, so it changes only
        /// when the object is fetched again.
        /// </summary>
        public int Unread
        {
            get { return GetProperty(UnreadProperty); }
        }


        #endregion
        #region Business Rules


        #endregion
        #region Authorization Rules


        #endregion
        #region Factory Methods

        public TeamFolderEntity()
        {
            // Marks the object as a child, so CSLA saves it through its parent rather than on its
            // own.
            MarkAsChild();
            // Turns off CSLA's IEditableObject handling, so data-binding BeginEdit/CancelEdit
            // calls do not snapshot or roll back this object.
            DisableIEditableObject = true;
        }

        #endregion
        #region DataPortal Hooks

        /// <summary>
        /// This method is used to initialize object properties to sensible default values
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            // Sets up the identity-field defaults before any column is read, so fields not covered
            // by the row still hold initialized values.
            InitializeIdentityFields();
        }

        protected void InitializeLists()
        {
        }
        #endregion

        #region CSLA Methods

        internal static TeamFolderEntity GetItem(CPSafeDataReader reader)
        {
            // Hands the reader, positioned on the current row, to the data portal, which builds a
            // new instance and calls Child_Fetch with it; the reader is not advanced here.
            return DataPortal.FetchChild<TeamFolderEntity>(reader);
        }

        /// <summary>
        /// Loads the business object from the current row of the reader
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Defaults come first so that Fetch can overwrite them with the row's values.
            InitializeReferenceTypeProperties();
            InitializeLists();
            Fetch(reader);
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty writes without rule checks or marking the object dirty, so a freshly
            // fetched object is not seen as changed.
            LoadProperty(TeamFolderIdProperty, reader.GetGuid("TeamFolderId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            // LeaderId may be null in the row, so the nullable identity form is used; the name
            // columns go into the same field.
            LoadProperty(LeaderIdProperty, reader.GetNullableIdentityField("LeaderId", "LeaderName", "LearderAlternateName"));
            LoadProperty(EntityTypeProperty, reader.GetString("EntityType"));
            LoadProperty(EntityIdProperty, reader.GetGuid("EntityId"));
            LoadProperty(PublicProperty, reader.GetBoolean("Public"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(UnreadProperty, reader.GetInt32("Unread"));
        }

        #endregion

        /// <summary>
        /// Each registration ties a property name to its typed backing field, which GetProperty,
        /// SetProperty and LoadProperty above all use.
        /// </summary>
        public static readonly PropertyInfo<Guid> TeamFolderIdProperty = RegisterProperty<Guid>(p => p.TeamFolderId);
        public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(p => p.Name);
        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
        public static readonly PropertyInfo<IdentityField<Guid?>> LeaderIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.LeaderId);
        public static readonly PropertyInfo<String> EntityTypeProperty = RegisterProperty<String>(p => p.EntityType);
        public static readonly PropertyInfo<Guid?> EntityIdProperty = RegisterProperty<Guid?>(p => p.EntityId);
        public static readonly PropertyInfo<Boolean> PublicProperty = RegisterProperty<Boolean>(p => p.Public);
        public static readonly PropertyInfo<Boolean> DeletedProperty = RegisterProperty<Boolean>(p => p.Deleted);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<int> UnreadProperty = RegisterProperty<int>(p => p.Unread);
    }
}
