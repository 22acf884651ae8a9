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
    using Csla.Rules;
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;

    /// <summary>
    /// Represents a product associated entity for a task.
    /// </summary>
    [Serializable]
    public class ProductAssociateEntity : CPBusinessBase<ProductAssociateEntity>, IReset
    {
        /// <summary>
        /// The product entity.
        /// </summary>
        public enum ProductEntity
        {
            /// <summary>
            /// None
            /// </summary>
            None = 0,

            /// <summary>
            /// Task
            /// </summary>
            Task = 1
        }

        /// <summary>
        /// The AssociateId property
        /// </summary>
        public static readonly PropertyInfo<Guid> AssociateIdProperty = RegisterProperty<Guid>(p => p.AssociateId);

        /// <summary>
        /// The EntityId property
        /// </summary>
        public static readonly PropertyInfo<Guid> EntityIdProperty = RegisterProperty<Guid>(p => p.EntityId);

        /// <summary>
        /// The ProductId property
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ProductIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProductId);

        /// <summary>
        /// The Entity property
        /// </summary>
        public static readonly PropertyInfo<ProductEntity> EntityProperty = RegisterProperty<ProductEntity>(p => p.Entity);

        /// <summary>
        /// The PrimaryItem property.
        /// </summary>
        public static readonly PropertyInfo<bool> PrimaryItemProperty = RegisterProperty<bool>(p => p.PrimaryItem);

        /// <summary>
        /// Gets or sets a guid that defines this entity's product associated id.
        /// </summary>
        public Guid AssociateId
        {
            get
            {
                return this.ReadProperty(AssociateIdProperty);
            }

            set
            {
                this.SetProperty(AssociateIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a guid that defines the associated entity id for this product associate.
        /// </summary>
        public Guid EntityId
        {
            get
            {
                return this.ReadProperty(EntityIdProperty);
            }

            set
            {
                this.SetProperty(EntityIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a guid that defines the associated product for this product associate.
        /// </summary>
        public IdentityField<Guid> ProductId
        {
            get
            {
                return this.ReadProperty(ProductIdProperty);
            }

            set
            {
                this.SetProperty(ProductIdProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value that defines the entity type for this product associate.
        /// </summary>
        public ProductEntity Entity
        {
            get
            {
                return this.ReadProperty(EntityProperty);
            }

            set
            {
                this.SetProperty(EntityProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value that defines if this product is the primary item or not.
        /// </summary>
        public bool PrimaryItem
        {
            get
            {
                return this.ReadProperty(PrimaryItemProperty);
            }

            set
            {
                this.SetProperty(PrimaryItemProperty, value);
            }
        }

        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            var loader = BusinessRulesLoaderCommand.Execute(new MobileList<string> { "99999", "99998" }, string.Empty);
            this.AddRules(loader.PageContent, loader.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Each id must be a non-empty Guid; the messages come from page content loaded with
            // the keys above.
            this.BusinessRules.AddRule(new GuidRequiredRule(AssociateIdProperty, pc.GetPageContentValue("X-AssociateId"), "60055", -9));
            this.BusinessRules.AddRule(new GuidRequiredRule(EntityIdProperty, pc.GetPageContentValue("X-TaskId"), "60055", -9));
            this.BusinessRules.AddRule(new GuidRequiredRule(ProductIdProperty, pc.GetPageContentValue("X-ProductId"), "60055", -9));

            // Entity must not be None, which is what any entity code other than TSK becomes.
            this.BusinessRules.AddRule(new ValidateEntityProperty(EntityProperty));
        }

        /// <summary>
        /// A rule to check Product type.
        /// </summary>
        private class ValidateEntityProperty : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateEntityProperty"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateEntityProperty(IPropertyInfo primaryProperty)
                : base(primaryProperty)
            {
                // Lists the property as its own input so the rule gets its value from the rule
                // context.
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Adds an error when the product entity has no valid value.
            /// </summary>
            /// <param name="context">The rule context.</param>
            protected override void Execute(IRuleContext context)
            {
                ProductAssociateEntity associated = (ProductAssociateEntity)context.Target;
                // Only None is rejected; Task is the only other value.
                if (associated.Entity == ProductEntity.None)
                {
                    context.AddErrorResult(this.PrimaryProperty, CPUtilities.AppendCodeToMessage("X-Product entity does not has a valid value.", CprErrorCode.CUSTOM_MESSAGE));
                }
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProductAssociateEntity"/> class.
        /// </summary>
        public ProductAssociateEntity()
        {
            // Marked as a child so it is saved only through its parent task.
            this.MarkAsChild();
        }

        #region Internal

        internal static ProductAssociateEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductAssociateEntity>(reader);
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
        protected void Child_Create(SingleCriteria<ProductAssociateEntity, TaskEntity> criteria)
        {
            this.InitializeIdentityFields();

            this.InitializeLists();

            // New links get a fresh AssociateId at once, so the required-Guid rule passes before
            // any save.
            this.LoadProperty(AssociateIdProperty, Guid.NewGuid());
            this.LoadProperty(EntityIdProperty, criteria.Value.TaskId);
            // Entity is set to Task because a link created here always hangs off a task.
            this.LoadProperty(EntityProperty, ProductEntity.Task);

            // Validation may be bypassed when the owning task asks for it, before the rules are
            // checked.
            TaskTreeEntity.SetBypassValidationForGrandChild<TaskEntity, ProductAssociateEntity>(criteria.Value, this);

            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Generate an object from a data reader.
        /// </summary>
        /// <param name="reader">An initialized data reader (already set to the current record).</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();

            this.Fetch(reader);

            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Create a persistently saved ProductAssociateEntity instance from the data.
        /// </summary>
        /// <param name="reader">The data.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            this.LoadProperty(AssociateIdProperty, reader.GetGuid("AssociateId"));
            this.LoadProperty(EntityIdProperty, reader.GetGuid("EntityId"));

            // Any entity code other than TSK loads as None, which the entity rule then flags.
            if (reader.GetString("EntityCode") == "TSK")
            {
                this.LoadProperty(EntityProperty, ProductEntity.Task);
            }
            else
            {
                this.LoadProperty(EntityProperty, ProductEntity.None);
            }

            // ProductName is read with the id for display; the list query gets it by joining
            // Product.
            this.LoadProperty(ProductIdProperty, reader.GetIdentityField("ProductId", "ProductName"));
            this.LoadProperty(PrimaryItemProperty, reader.GetBoolean("PrimaryItem"));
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
            this.SerializeItem(parentNode);
        }

        private void SerializeItem(XElement parentNode)
        {
            XElement node = null;
            if (parentNode != null)
            {
                // Deleted items are checked first, before IsNew, and write only the key with
                // dbaction 3.
                if (this.IsDeleted)
                {
                    node = new XElement(
                        "product",
                        new XAttribute("dbaction", 3.ToString()),
                        new XAttribute("associateid", this.ReadProperty(AssociateIdProperty).ToString()));
                }
                else
                {
                    node = new XElement(
                        "product",
                        new XAttribute("dbaction", this.IsNew ? 2 : 1),
                        new XAttribute("associateid", this.ReadProperty(AssociateIdProperty).ToString()),
                        new XAttribute("productid", this.ReadProperty(ProductIdProperty).DBValue.ToString()),
                        new XAttribute("primaryitem", this.ReadProperty(PrimaryItemProperty).ToString()));
                }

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
            // Marks the object clean so an unchanged link is not written again.
            this.MarkClean();
        }
    }
}
