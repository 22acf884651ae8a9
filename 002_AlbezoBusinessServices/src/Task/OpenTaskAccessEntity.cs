namespace Albezo.BusinessServices.Task
{
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.BO.Rules;
    using Albezo.CommonServices.MetaDataV2;
    using Csla;
    using Csla.Core;
    using System;
    using System.Xml.Linq;

    /// <summary>
    /// Represents a open task access for a task.
    /// </summary>
    [Serializable]
    public class OpenTaskAccessEntity : CPBusinessBase<OpenTaskAccessEntity>, IReset
    {
        /// <summary>
        /// The TaskId property
        /// </summary>
        public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(p => p.TaskId);

        /// <summary>
        /// The UserAccessId property
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> UserAccessIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.UserAccessId);

        /// <summary>
        /// The GlobalWorkgroupId property
        /// </summary>
        public static readonly PropertyInfo<Guid?> GlobalWorkgroupIdProperty = RegisterProperty<Guid?>(p => p.GlobalWorkgroupId);

        /// <summary>
        /// A plain field, not a registered property, so changing it does not mark the object dirty
        /// or run rules.
        /// </summary>
        private UserAccess _accessType;

        /// <summary>
        /// Specify the user access type (role, global workgroup, workgroup) for this task.
        /// </summary>
        public UserAccess AccessType
        {
            get
            {
                return this._accessType;
            }

            set
            {
                this._accessType = value;
            }
        }

        /// <summary>
        /// Gets or sets a guid that defines the associated task.
        /// </summary>
        public Guid TaskId
        {
            get
            {
                return this.ReadProperty(TaskIdProperty);
            }

            internal set
            {
                this.SetProperty(TaskIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a guid that defines this user access(role id, global workgroup id or workgroup id).
        /// </summary>
        public IdentityField<Guid> UserAccessId
        {
            get
            {
                return this.ReadProperty(UserAccessIdProperty);
            }

            set
            {
                this.SetProperty(UserAccessIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a guid that defines the global workgroup this workgroup user access belongs to.
        /// </summary>
        public Guid? GlobalWorkgroupId
        {
            get
            {
                return this.ReadProperty(GlobalWorkgroupIdProperty);
            }

            set
            {
                this.SetProperty(GlobalWorkgroupIdProperty, value);
            }
        }

        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // Rules are loaded by page-content key; the key list decides which labels and metadata
            // reach AddRules.
            var loader = BusinessRulesLoaderCommand.Execute(new MobileList<string> { "99999" }, string.Empty);
            this.AddRules(loader.PageContent, loader.MetaData);
        }

        /// <summary>
        /// No rules are added yet, so this entity has no property validation of its own.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="OpenTaskAccessEntity"/> class.
        /// </summary>
        public OpenTaskAccessEntity()
        {
            // Marked as a child so it is saved only as part of its task.
            MarkAsChild();
        }

        #region Internal

        internal static OpenTaskAccessEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<OpenTaskAccessEntity>(reader);
        }

        #endregion

        /// <summary>
        /// Initializes the Children.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #region Server Side Data Access

        /// <summary>
        /// Create a new instance of the object.
        /// </summary>
        /// <param name="criteria">A single criteria object to filter results.  Used by CSLA.NET to 
        /// pass in the Task</param>
        protected void Child_Create(SingleCriteria<OpenTaskAccessEntity, TaskEntity> criteria)
        {
            // Identity fields are set up before any property is loaded so LoadProperty sees them
            // already in place.
            this.InitializeIdentityFields();

            // LoadProperty does not mark the object dirty or run rules; CheckRules below runs them
            // once.
            this.LoadProperty(TaskIdProperty, criteria.Value.TaskId);

            // Validation may be bypassed here when the owning task asks for it, before the rules
            // are checked.
            TaskTreeEntity.SetBypassValidationForGrandChild<TaskEntity, OpenTaskAccessEntity>(criteria.Value, this);

            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Generate an object from a data reader.
        /// </summary>
        /// <param name="reader">An initialized data reader (already set to the current record).</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();

            // Loading comes before CheckRules so rules see the stored values.
            this.Fetch(reader);

            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Create a persistently saved OpenTaskAccessEntity instance from the data.
        /// </summary>
        /// <param name="reader">The data.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            this.LoadProperty(TaskIdProperty, reader.GetGuid("TaskId"));
            this.LoadProperty(UserAccessIdProperty, reader.GetIdentityField("UserAccessId"));
            // Role rows carry the all-zero id in this column, because the list query fills it with
            // a constant.
            this.LoadProperty(GlobalWorkgroupIdProperty, reader.GetGuid("GlobalWorkgroupId"));
            // Codes must match the SQL literals and SerializeItem; any other value becomes None.
            switch (reader.GetString("AccessType"))
            {
                case "ROL":
                    this.AccessType = UserAccess.Role;
                    break;
                case "GWG":
                    this.AccessType = UserAccess.GlobalWorkgroup;
                    break;
                case "WG":
                    this.AccessType = UserAccess.Workgroup;
                    break;
                default:
                    this.AccessType = UserAccess.None;
                    break;
            }
        }
        #endregion

        #region Serialize/Deserialize
        /// <summary>
        /// Inserts the item.
        /// </summary>
        /// <param name="parentNode">The parent XML node.</param>
        protected void Child_Insert(XElement parentNode)
        {
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// Updates the item.
        /// </summary>
        /// <param name="parentNode">The parent XML node.</param>
        protected void Child_Update(XElement parentNode)
        {
            this.SerializeItem(parentNode);
        }

        /// <summary>
        /// Deletes the item.
        /// </summary>
        /// <param name="parentNode">The parent XML node.</param>
        protected void Child_DeleteSelf(XElement parentNode)
        {
            // Delete uses the same serializer; the dbaction attribute then tells the database what
            // to do.
            this.SerializeItem(parentNode);
        }

        private void SerializeItem(XElement parentNode)
        {
            XElement node = null;
            if (parentNode != null)
            {
                // None has no case here, so it is written as an empty access type.
                string type = string.Empty;
                switch (this.AccessType)
                {
                    case UserAccess.Role:
                        type = "ROL";
                        break;
                    case UserAccess.GlobalWorkgroup:
                        type = "GWG";
                        break;
                    case UserAccess.Workgroup:
                        type = "WG";
                        break;
                }

                node = new XElement(
                    "opentask",
                    new XAttribute("dbaction", this.IsNew ? 2 : 3),
                    new XAttribute("useraccessid", this.ReadProperty(UserAccessIdProperty).DBValue.ToString()),
                    new XAttribute("accesstype", type),
                    new XAttribute("globalworkgroupid", this.ReadProperty(GlobalWorkgroupIdProperty).ToString()));

                // Always true once the element is built; the check only guards the Add.
                if (node != null)
                {
                    parentNode.Add(node);
                }
            }
        }
        #endregion

        /// <summary>
        /// Resets value to original settings. i.e. this is not changed anymore.
        /// </summary>
        public void Reset()
        {
            // Marks the object clean so it is not written again until it changes.
            this.MarkClean();
        }
    }
}
