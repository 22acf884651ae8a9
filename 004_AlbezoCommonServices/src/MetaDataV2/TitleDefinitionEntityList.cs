using System;
using System.Data;
using System.Linq;

using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;

using System.Data.SqlClient;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Shared;
using System.Web;
using Dapper;
using System.Data.Common;
using Albezo.CommonServices.CPCache;




namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    /// A business layer containing a list of title definition business objects
    /// Loaded with all title definitions of an entity for the session's company profile and language.
    /// </summary>
    [Serializable]
    public class TitleDefinitionEntityList : CPDynamicListBase<TitleDefinitionEntity>
    {
        /// <summary>
        /// A simple query to get the title definition information from the database for all session user.
        /// </summary>
        /// <returns>
        /// A title definition list with all initialized titles with the right language, with entity information.
        /// </returns>
        public static TitleDefinitionEntityList GetDataByEntity(string entity, ITitleDefinitionRepository repository = null)
        {
            // Both GlobalContext entries must be set before this is called. A missing key yields
            // null, and ToString on it fails here.
            string companyProfile = ApplicationContext.GlobalContext["CompanyProfile"].ToString();
            string language = ApplicationContext.GlobalContext["Language"].ToString();
            // The profile is validated before it is reduced to a flag. After this point only "1"
            // or "0" remains.
            ITDFlagUtility.Validate(companyProfile);
            // The company profile is passed as the criteria's itdflag argument, which turns it
            // into the "1"/"0" flag.
            return DataPortal.Fetch<TitleDefinitionEntityList>(new CriteriaByEntity(companyProfile, language, entity, repository));
        }

        /// <summary>
        /// Calls to fetch the title object
        /// </summary>
        /// <param name="criteria">
        /// A critiera object by Entity and language
        /// </param>
        protected void DataPortal_Fetch(CriteriaByEntity criteria)
        {
            // List-changed events are turned off during the bulk add, so bound consumers do not
            // get one event per item. They are turned back on once all rows are in.
            RaiseListChangedEvents = false;
            var rows = criteria.Repository.Get(criteria.Entity, criteria.Language, criteria.ITDFlag);
            // Item order is the order the repository returns, which is sorted by Item in the
            // query.
            var result = rows.Select(TitleDefinitionEntity.CreateTitleDefinitionItem).ToList();
            AddRange(result);
            RaiseListChangedEvents = true;
        }

        [Serializable]
        protected internal class CriteriaByEntity : CPCriteriaBase<CriteriaByEntity>
        {
            public static readonly PropertyInfo<string> ITDFlagProperty = RegisterProperty<string>(c => c.ITDFlag);
            internal string ITDFlag
            {
                get { return ReadProperty<string>(ITDFlagProperty); }
                set { LoadProperty(ITDFlagProperty, value); }
            }

            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
            internal string Language
            {
                get { return ReadProperty<string>(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            public static readonly PropertyInfo<string> EntityProperty= RegisterProperty<string>(c => c.Entity);
            internal string Entity
            {
                get { return ReadProperty<string>(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            public static readonly PropertyInfo<ITitleDefinitionRepository> RepositoryProperty = RegisterProperty<ITitleDefinitionRepository>(c => c.Repository);
            internal ITitleDefinitionRepository Repository
            {
                get { return ReadProperty<ITitleDefinitionRepository>(RepositoryProperty); }
                set { LoadProperty(RepositoryProperty, value); }
            }

            /// <summary>
            /// Parameterless constructor required for CSLA serialization of the criteria.
            /// </summary>
            private CriteriaByEntity() { }

            internal CriteriaByEntity(string itdflag, string language, string entity, ITitleDefinitionRepository repository)
            {
                // Only the profile "ITD", in any letter case, gives "1". Every other profile gives
                // "0". For example, "itd" gives "1" and "PSO" gives "0". The profile must not be
                // null.
                ITDFlag = itdflag.ToUpper() == "ITD" ? "1" : "0";
                Language = language;
                Entity = entity;
                // A null repository falls back to the database-backed repository. Callers pass one
                // only to substitute the data source.
                Repository = repository ?? new TitleDefinitionRepository();
            }

        }

    }
}
