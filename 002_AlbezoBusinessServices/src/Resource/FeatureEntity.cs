using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Represents a feature assigned to a resource.
    /// </summary>
    [Serializable]
    public class FeatureEntity : CPBusinessBase<FeatureEntity>
    {
        #region Business Properties and Methods

        #region Property Declarations

        /// <summary>
        /// Contains the property info for the ResourceId property.
        /// </summary>
        /// <value>The property info for the ResourceId property.</value>
        public static readonly PropertyInfo<Guid>
            ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);

        /// <summary>
        /// Gets or sets the ResourceId value.
        /// </summary>
        /// <value>The ResourceId.</value>
        public Guid ResourceId
        {
            get { return GetProperty<Guid>(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the FeatureCode property.
        /// </summary>
        /// <value>The property info for the FeatureCode property.</value>
        public static readonly PropertyInfo<string> FeatureCodeProperty = RegisterProperty<string>(p => p.FeatureCode);

        /// <summary>
        /// Gets or sets the FeatureCode value.
        /// </summary>
        /// <value>The FeatureCode.</value>
        public string FeatureCode
        {
            get { return GetProperty<string>(FeatureCodeProperty); }
            set { SetProperty(FeatureCodeProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the Signature property.
        /// </summary>
        /// <value>The Signature property.</value>
        public static readonly PropertyInfo<string>
            SignatureProperty = RegisterProperty<string>(p => p.Signature);

        /// <summary>
        /// Gets or sets the Signature value.
        /// </summary>
        /// <value>The Signature.</value>
        public string Signature
        {
            get { return GetProperty<string>(SignatureProperty); }
            set { SetProperty(SignatureProperty, value); }
        }
        #endregion

        #region Business Rules

        /// <summary>
        /// <para>Adds the business rules to the list of applied business rules.</para>
        /// <para>Inheritors should call this to get any rules in the base object first so the inheritor's rules 
        /// are added so they are checked last.</para>
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // Load resource - person rules and validation rules and define required fields
            var ids = new Csla.Core.MobileList<string> { "99999" };
            ids.Add("99998");
            var cmd = BusinessRulesLoaderCommand.Execute(ids, "");
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        /// <summary>
        /// Adds the meta data rules, when meta data is available.
        /// </summary>
        /// <param name="pc">The page content.</param>
        /// <param name="metaData">The meta data.</param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
        }

        #endregion

        #endregion // Business Methods

#if !SILVERLIGHT
        #region Data Access
        #region Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureEntity"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Child object.</remarks>
        public FeatureEntity()
            : base()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Loads an instance of the FeatureEntity class.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns>FeatureEntity with loaded object.</returns>
        internal static FeatureEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FeatureEntity>(reader);
        }

        /// <summary>
        /// Initializes the lists.
        /// </summary>
        protected void InitializeLists()
        {
        }
        #endregion

        #region Data Access - Fetch

        /// <summary>
        /// Fetches the business data for create.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        [RunLocal]
        protected void Child_Create(SingleCriteria<FeatureEntity, ResourceEntity> criteria)
        {
            // Identify the object with a value
            InitializeIdentityFields();

            // Define what lists should be init'ed with null values.
            InitializeLists();

            // Initialize parent column values.
            LoadProperty(ResourceIdProperty, criteria.Value.ResourceId);

            // Check all object level validation rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the business data.
        /// Called from FeatureEntityList.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <remarks>This is called when fetching the FeatureEntityList.</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Identify the object with a value
            InitializeIdentityFields();

            // Define what lists should be init'ed with null values.
            InitializeLists();

            // Fetch the business data.
            Fetch(reader);

            // Check all object level validation rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty(FeatureCodeProperty, reader.GetString("FeatureCode"));
            LoadProperty(SignatureProperty, reader.GetString("Signature"));
        }
        #endregion

        #region Data Access - Insert

        /// <summary>
        /// Called when this feature is being inserted.
        /// </summary>
        /// <param name="tx">The tx.</param>
        /// <remarks>This is called from the FeatureEntityList.</remarks>
        protected void Child_Insert(DbTransaction tx)
        {
            var resource = (ResourceEntity)((FeatureEntityList)Parent).Parent;

            // Add Features for the Resource
            FeaturesRolesCommand.AddFeature(ResourceId.ToString(), resource.HistoryId, resource.securityTracking, FeatureCode, resource.CountLicense, tx);

            if (resource.CountLicense && !resource.addedFeaturesLicenced.ContainsKey(FeatureCode))
            {
                resource.addedFeaturesLicenced.Add(FeatureCode, true); // true indicate the change of features requiring licensing recalc
            }
        }

        #endregion

        #region Data Access - Update

        /// <summary>
        /// Executes Update.
        /// </summary>
        /// <param name="tx">The tx.</param>
        protected void Child_Update(DbTransaction tx)
        {
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }
        #endregion

        #region Data Access - Delete

        /// <summary>
        /// Deletes the specifice instance with data.
        /// </summary>
        /// <param name="tx">The tx.</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            var resource = (ResourceEntity)((FeatureEntityList)Parent).Parent;

            // Delete Features for the Resource
            FeaturesRolesCommand.DeleteFeature(ResourceId.ToString(), resource.HistoryId, resource.securityTracking, FeatureCode, resource.CountLicense, tx);
            if (resource.CountLicense && !resource.deletedFeaturesLicenced.ContainsKey(FeatureCode))
            {
                resource.deletedFeaturesLicenced.Add(FeatureCode, false); // false indicate the change of features not requiring licensing recalc
            }
        }
        #endregion
        #endregion

#endif //!SILVERLIGHT
    }
}
