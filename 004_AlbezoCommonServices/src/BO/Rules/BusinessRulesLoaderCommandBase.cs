/*
 * Holds the inputs and results of a page content and metadata load as CSLA managed properties. A
 * caller sets PageContentIds and, optionally, MetaDataEntity, then runs DataPortal_Execute, which
 * reads those inputs and writes PageContent and MetaData. The static Execute does these steps in
 * that order on a new instance.
 */
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Rules;
using System;
using System.Security.Principal;

namespace Albezo.CommonServices.BO.Rules
{
    [Serializable()]
    public class BusinessRulesLoaderCommandBase<T> : CPCommandBase<BusinessRulesLoaderCommandBase<T>> where T : BusinessRulesLoaderCommandBase<T>
    {
        /// <summary>
        /// Input: the page content ids to fetch. It must be set before DataPortal_Execute, which
        /// calls ToArray on it.
        /// </summary>
        public static readonly PropertyInfo<MobileList<string>> PageContentIdsProperty =
        RegisterProperty<MobileList<string>>(c => c.PageContentIds);
        public MobileList<string> PageContentIds
        {
            get { return ReadProperty(PageContentIdsProperty); }
            set { LoadProperty(PageContentIdsProperty, value); }
        }

        /// <summary>
        /// Input: the entity whose metadata is loaded. Null or whitespace skips the metadata fetch.
        /// </summary>
        public static readonly PropertyInfo<string> MetaDataEntityProperty =
        RegisterProperty<string>(c => c.MetaDataEntity);
        public string MetaDataEntity
        {
            get { return ReadProperty(MetaDataEntityProperty); }
            set { LoadProperty(MetaDataEntityProperty, value); }
        }

        /// <summary>
        /// Result: the strings for PageContentIds, filled by DataPortal_Execute.
        /// </summary>
        public static readonly PropertyInfo<PageContentNameValueList> PageContentProperty =
        RegisterProperty<PageContentNameValueList>(c => c.PageContent);
        public PageContentNameValueList PageContent
        {
            get { return ReadProperty(PageContentProperty); }
            set { LoadProperty(PageContentProperty, value); }
        }

        /// <summary>
        /// Result: the entity metadata. It is left unloaded when MetaDataEntity is blank.
        /// </summary>
        public static readonly PropertyInfo<MetaDataEntityList> MetaDataProperty =
        RegisterProperty<MetaDataEntityList>(c => c.MetaData);
        public MetaDataEntityList MetaData
        {
            get { return ReadProperty(MetaDataProperty); }
            set { LoadProperty(MetaDataProperty, value); }
        }

        #region Factory Methods

        public static bool CanExecuteCommand()
        {
            // Always grants, so the SecurityException checks in both Execute methods never fire as
            // written.
            return true;
        }

        public static BusinessRulesLoaderCommandBase<T> Execute(MobileList<string> pageContentIds, string metaDataEntity)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            // Builds an instance of the base type itself, not of T.
            var cmd = new BusinessRulesLoaderCommandBase<T>();
            cmd.MetaDataEntity = metaDataEntity;
            cmd.PageContentIds = pageContentIds;
            cmd.DataPortal_Execute();
            return cmd;
        }
        #endregion

        #region DataPortal_Execute

        protected override void DataPortal_Execute()
        {
            // A null PageContentIds throws here, before any fetch is made.
            PageContent = PageContentNameValueList.GetStrings(PageContentIds.ToArray());

            // Metadata is fetched only for a non-blank entity name. Otherwise MetaData keeps
            // whatever it already held.
            if (!string.IsNullOrWhiteSpace(MetaDataEntity))
                MetaData = MetaDataEntityList.GetMetaDataByEntity(MetaDataEntity, null, null, null);
        }
        #endregion
    }
}
