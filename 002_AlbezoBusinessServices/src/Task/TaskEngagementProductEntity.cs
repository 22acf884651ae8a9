namespace Albezo.BusinessServices.Task
{
    using System;
    using System.Data;
    using System.Linq;
    using System.Xml.Linq;
    using Albezo.CommonServices.BackgroundJobs;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.BO.Rules;
    using Csla;
    using Csla.Core;
    using Csla.Core.FieldManager;
    using Csla.Rules.CommonRules;
    using Microsoft.Practices.EnterpriseLibrary.Data;

    /// <summary>
    /// Immediate parent - Task
    /// </summary>
    [Serializable()]
    public class TaskEngagementProductEntity : CPBusinessBase<TaskEngagementProductEntity>, IReset
    {
        #region Business Properties and Methods

        /// <summary>
        /// Maintains metadata about <see cref="TaskId"/> property.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> TaskIdProperty = RegisterProperty<System.Guid>(p => p.TaskId);

        /// <summary>
        /// Gets the Task Id value.
        /// DbType: uniqueidentifier, AllowDBNull: False, IsPrimaryKey: True, IsForeignKey: True, IsIdentity: False
        /// </summary>
        public System.Guid TaskId
        {
            // Part of the composite key together with EngagementProductId.
            get { return this.ReadProperty(TaskIdProperty); }
            set { this.SetProperty(TaskIdProperty, value); }
        }
        /// <summary>
        /// Maintains metadata about <see cref="EngagementProductId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> EngagementProductIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.EngagementProductId);

        /// <summary>
        /// Gets and sets the Engagement Product Id value.
        /// DbType: uniqueidentifier, AllowDBNull: False, IsPrimaryKey: True, IsForeignKey: True, IsIdentity: False
        /// </summary>
        public IdentityField<System.Guid> EngagementProductId
        {
            get { return this.ReadProperty(EngagementProductIdProperty); }
            set { this.SetProperty(EngagementProductIdProperty, value); }
        }

        #endregion

        #region Business Rules

        /// <summary>
        /// Adds the business rules of the entity
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<string> mlist = new MobileList<string>();
            mlist.Add(CPSqlErrors.CPRequiredEntity.ToString());
            mlist.Add(CPSqlErrors.CPRequiredField.ToString());
            // Loads the page content and metadata for these two error categories in a single
            // command. The empty string is passed as the second argument.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(mlist, string.Empty);
            this.AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // Both keys must be non-empty Guids. The messages are page content looked up by key,
            // and the "60055" and -9 arguments are shared by both rules.
            this.BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.GuidRequiredRule(EngagementProductIdProperty, pc.GetPageContentValue("X-EngagementProductId"), "60055", -9));
            this.BusinessRules.AddRule(new Albezo.CommonServices.BO.Rules.GuidRequiredRule(TaskIdProperty, pc.GetPageContentValue("X-TaskId"), "60055", -9));
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="TaskEngagementProductEntity"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Csla object. Use factory methods instead.</remarks>
        public TaskEngagementProductEntity()
        {
            // These objects are always owned by a list and are saved through their parent task.
            // They are never saved on their own.
            MarkAsChild();
        }

        /// <summary>
        /// Factory method. Loads a <see cref="TaskEngagementProductEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <returns>A reference to the fetched <see cref="TaskEngagementProductEntity"/> object.</returns>
        internal static TaskEngagementProductEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TaskEngagementProductEntity>(reader);
        }

        /// <summary>
        /// Initializes the child lists of the object
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="TaskEngagementProductEntity"/> object.
        /// </summary>
        protected void Child_Create(SingleCriteria<TaskEngagementProductEntity, TaskEntity> criteria)
        {
            InitializeIdentityFields();
            this.InitializeLists();
            // The task id comes from the owning task, so a new link always points at its parent
            // task. The engagement product id stays at its initialized default until the caller
            // sets it.
            this.LoadProperty(TaskIdProperty, criteria.Value.TaskId);
            // Copies the parent task's validation bypass onto this grandchild, so that a task
            // skipping validation also skips it here. This must happen before CheckRules runs
            // below.
            Task.TaskTreeEntity.SetBypassValidationForGrandChild<TaskEntity, TaskEngagementProductEntity>(criteria.Value, this);
            // Runs the rules straight away, so a new item is invalid until EngagementProductId is
            // set.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Factory method. Loads a <see cref="TaskEngagementProductEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            this.InitializeLists();
            this.Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a <see cref="TaskEngagementProductEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            // load the data from the safedatareader
            this.LoadProperty(TaskIdProperty, reader.GetGuid("TaskId"));
            // The product name comes back with the id so the identity field can show it without a
            // second query. The list query selects ProductName through the joins for this reason.
            this.LoadProperty(EngagementProductIdProperty, reader.GetIdentityField("EngagementProductId", "ProductName"));
        }

        /// <summary>
        /// Called when inserting an item.
        /// </summary>
        protected void Child_Insert(XElement parentNode)
        {
            SerializeItem(parentNode);
        }

        /// <summary>
        /// Called when updating an item
        /// </summary>
        protected void Child_Update(XElement parentNode)
        {
        }

        /// <summary>
        /// Called when deleting an item
        /// </summary>
        protected void Child_DeleteSelf(XElement parentNode)
        {
            SerializeItem(parentNode);
        }

        /// <summary>
        /// Serialize a new/deleted node
        /// </summary>
        /// <param name="parentNode">xml node to add child items to</param>
        private void SerializeItem(XElement parentNode)
        {
            XElement item = null;
            // With no parent node there is nowhere to record the action, so nothing is written and
            // no error is raised.
            if (parentNode != null)
            {
                // Writes one engproduct action for this link. A new object is an insert, so
                // dbaction "2" is sent; an existing object can only reach here through
                // Child_DeleteSelf, so it is sent as "3".
                item = new XElement(
                      "engproduct",
                        new XAttribute(
                            "dbaction",
                            IsNew ? "2" : "3"),
                        new XAttribute(
                            "engagementproductid",
                            this.ReadProperty(EngagementProductIdProperty).DBValue.ToString()));

                // The element has just been constructed, so this check never fails while
                // parentNode is non-null.
                if (item != null)
                {
                    parentNode.Add(item);
                }
            }
        }

        /// <summary>
        /// Resets the object back to its default values
        /// </summary>
        public void Reset()
        {
            // Only clears the dirty flag and leaves the field values as they are. It is used once
            // the actions have been saved with the task.
            this.MarkClean();
        }

        #endregion
    }
}
