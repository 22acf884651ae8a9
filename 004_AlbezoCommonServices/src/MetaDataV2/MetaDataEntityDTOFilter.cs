/*
 * Defines the query inputs for a metadata fetch. The list's Criteria subclass fills
 * ApplicationType and Language from the CSLA GlobalContext and then lets callers override them.
 * Both setters ignore null, so an omitted override keeps the context value. ITD and ITDFlag are
 * not stored; they read "CompanyProfile" from GlobalContext on every access.
 */
namespace Albezo.CommonServices.MetaDataV2
{
    using Albezo.CommonServices.BO;
    using Csla;
    using System;
    using System.Collections.Specialized;
    using System.Web;

    public class MetaDataEntityDTOFilter
    {
        #region Fields

        private string ApplicationTypeProperty;
        private string LanguageProperty;

        #endregion

        #region Public Properties

        public string ApplicationType
        {
            get { return ApplicationTypeProperty; }
            set
            {
                // A null assignment is ignored and the previous value stays. GetMetaDataByEntity
                // passes applicationType null by default, so the value set by the Criteria
                // constructor survives.
                if (value != null)
                    ApplicationTypeProperty = value;
            }
        }

        public string BOName { get; set; }
        public string BOPropertyName { get; set; }

        public bool ITD
        {
            get
            {
                // The comparison ignores case, so "itd" and "ITD" both give true. If
                // "CompanyProfile" is absent, ToString on the null entry throws a
                // NullReferenceException, and the same holds for ITDFlag.
                return ((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString().ToUpper() == "ITD";
            }
        }
        public string ITDFlag
        {
            get
            {
                // Returns the profile text unchanged. The list's fetch validates it and passes it
                // to each MetaDataEntity as its ITD flag.
                return ((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString();
            }
        }

        public string Language
        {
            get { return LanguageProperty; }
            set
            {
                // Null is ignored here as well, so GetMetaDataByEntity called without a language
                // keeps the "Language" value the Criteria constructor read from GlobalContext.
                if (value != null)
                    LanguageProperty = value;
            }
        }

        /// <summary>
        /// Set true only by GetMetaDataByEntityForTemplate. It makes MetaDataEntity.Fetch clear the
        /// mandatory, not-editable and locked flags.
        /// </summary>
        public bool Template { get; set; }

        #endregion
    }
}
