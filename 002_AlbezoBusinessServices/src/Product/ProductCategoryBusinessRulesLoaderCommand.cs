using System;
using System.Security;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;

namespace Albezo.BusinessServices.Product
{
	
	/// <summary>
    /// CSLA command for returning the Product Category descripton which is used for the Business Rules.
    /// </summary>
    [Serializable]
    public class ProductCategoryBusinessRulesLoaderCommand : BusinessRulesLoaderCommandBase<ProductCategoryBusinessRulesLoaderCommand>
    {
        #region Business Methods

        //This element is used to send the description from the server.
        public static readonly PropertyInfo<string> ProductCategoryDescriptionProperty =
            RegisterProperty(new PropertyInfo<string>("ProductCategoryDescription"));
        
        /// <summary>
        /// Product category description.
        /// </summary>
        /// <value>Product category description.</value>
        public string ProductCategoryDescription
        {
            get { return ReadProperty(ProductCategoryDescriptionProperty); }
            set { LoadProperty(ProductCategoryDescriptionProperty, value); }
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Execute runs DataPortal_Execute directly in the caller's process, not through the data
        /// portal, after the permission check.
        /// </summary>
        public static ProductCategoryBusinessRulesLoaderCommand Execute(MobileList<string> pageContentIds, string metaDataEntity)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");
            var results = new ProductCategoryBusinessRulesLoaderCommand() { MetaDataEntity = metaDataEntity, PageContentIds = pageContentIds };
            results.DataPortal_Execute();
            return results;
        }
        #endregion

        #region Server side methods

        protected override void DataPortal_Execute()
        {
            // The base class loads the business rules for the page content ids and entity set
            // above, so it must run before the caption is read.
            base.DataPortal_Execute();  // Important to call base method first.
            // The caption is read from the SingularTitle field of ProductCategory, so rules see
            // the label currently configured for that field.
            ProductCategoryDescription =
                GetDescriptionCommand.GetCaptionDescription("SingularTitle", "ProductCategory").Description;
        }
        #endregion

    }
}
