using Csla;
using Csla.Data;
using Csla.Rules;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Shared;
using static Albezo.CommonServices.MetaDataV2.Rules;

namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    /// Read-only list of field settings for one business object, or for one property of it. Fetched
    /// only through the static factory methods.
    /// </summary>
    [Serializable]
    public class MetaDataEntityList : CPReadOnlyListBase<MetaDataEntityList, MetaDataEntity>
    {
        [Serializable]
        protected internal class Criteria : MetaDataEntityDTOFilter
        {
            internal IMetaDataRepository Repository { get; set; }

            /// <summary>
            /// The defaults come from the global context: ApplicationType is "W" when none is set.
            /// Language must be present, or ToString throws. With no repository passed, a new
            /// MetaDataRepository is used.
            /// </summary>
            internal Criteria(IMetaDataRepository repository)
            {
                if (ApplicationContext.GlobalContext["ApplicationType"] != null)
                    ApplicationType = ApplicationContext.GlobalContext["ApplicationType"].ToString();
                else
                    ApplicationType = "W";

                Language = ApplicationContext.GlobalContext["Language"].ToString();
                Repository = repository??new MetaDataRepository();
            }
        }

        /// <summary>
        /// Gets metadata entity with the specified Index or index pair.
        /// </summary>
        /// <remarks>
        /// Supports keys of the form [Entity][Field] and
        /// [Entity]|[Field].
        /// </remarks>
        public virtual MetaDataEntity this[string index]
        {
            // The pipe form and the plain form are both tested on each item. The first item
            // matching either wins, and null is returned when none match.
            get
            {
                return this.Items.FirstOrDefault(p => p.Index2.Equals(index,
                    StringComparison.CurrentCultureIgnoreCase) || p.Index1.Equals(index,
                    StringComparison.CurrentCultureIgnoreCase));
            }
        }

        /// <summary>
        /// Same key rules as the indexer, but gives the position, or -1 when nothing matches or the
        /// list is empty.
        /// </summary>
        public virtual int IndexOf(string name)
        {
            if (this.Items.Count == 0)
            {
                return -1;
            }
            for (int i = 0; i < this.Items.Count; i++)
            {
                MetaDataEntity item = this.Items[i];
                if (item != null)
                {
                    if ((item.Entity + item.Field).Equals(name, StringComparison.CurrentCultureIgnoreCase)
                        || (item.Entity + "|" + item.Field).Equals(name, StringComparison.CurrentCultureIgnoreCase))
                    {
                        return i;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// Matches on BOPropertyName with invariant culture, ignoring case, and returns null when
        /// none match. An item with a null BOPropertyName throws here.
        /// </summary>
        public MetaDataEntity GetBOProperty(string name)
        {
            foreach (MetaDataEntity item in this.Items)
            {
                if (item.BOPropertyName.Equals(name, StringComparison.InvariantCultureIgnoreCase))
                {
                    return item;
                }
            }
            return null;
        }

        public static MetaDataEntityList GetMetaDataItem(string entity, string field, IMetaDataRepository repository = null)
        {
            MetaDataEntityList customList;

            customList = DataPortal.Fetch<MetaDataEntityList>(new Criteria(repository)
            {
                      BOName = entity,
                      BOPropertyName = field,
                      Template = false
            });

            return customList;
        }

        /// <summary>
        /// A null language or applicationType leaves the defaults from the Criteria constructor in
        /// place, because the setters ignore null.
        /// </summary>
        public static MetaDataEntityList GetMetaDataByEntity(string entity, string language = null, string applicationType = null, IMetaDataRepository repository = null)
        {
            MetaDataEntityList customList;

            customList = DataPortal.Fetch<MetaDataEntityList>(new Criteria(repository)
            {
                      Language = language,
                      BOName = entity,
                      BOPropertyName = string.Empty,
                      Template = false,
                      ApplicationType = applicationType
            });

            return customList;
        }


        /// <summary>
        /// Provides the metadata required by templates.
        /// </summary>
        /// <param name="entity">The business object.</param>
        /// <returns>A list of all metadata required by a template.</returns>
        /// <remarks>
        /// This method fetches a list of metadata with the mandatory, not
        /// editable and locked after entry flags cleared, so Mandatory will
        /// not reflect the configured value. For any other uses, please use
        /// GetMetaDataByEntity.
        /// </remarks>
        public static MetaDataEntityList GetMetaDataByEntityForTemplate(string entity, IMetaDataRepository repository = null)
        {
            MetaDataEntityList customList;

            customList = DataPortal.Fetch<MetaDataEntityList>(new Criteria(repository)
            {
                        BOName = entity,
                        BOPropertyName = string.Empty,
                        Template = true
            });

            return customList;
        }

        /// <summary>
        /// Add custom metadata rules to the specified business rules object.
        /// </summary>
        /// <param name="rules">An existing business rules object.</param>
        /// <param name="manager">The field data manager that will provide
        /// the properties values.</param>
        public void AddMetaDataRules(BusinessRules rules, Csla.Core.FieldManager.FieldDataManager manager)
        {
            AddMetaDataRules(rules, manager, CPMetadataMode.CheckAlways, "default");
        }

        /// <summary>
        /// Add custom metadata rules to the specified business rules object.
        /// </summary>
        /// <param name="rules">An existing business rules object.</param>
        /// <param name="manager">The field data manager that will provide
        /// the properties values.</param>
        /// <param name="ruleSet">The name of the rule set to add these
        /// metadata rules to.</param>
        public void AddMetaDataRules(BusinessRules rules, Csla.Core.FieldManager.FieldDataManager manager, string ruleSet)
        {
            AddMetaDataRules(rules, manager, CPMetadataMode.CheckAlways, ruleSet);
        }

        /// <summary>
        /// Add custom metadata rules to the specified business rules object.
        /// </summary>
        /// <param name="rules">An existing business rules object.</param>
        /// <param name="manager">The field data manager that will provide
        /// the properties values.</param>
        /// <param name="mode">The metadata checking mode to use.</param>
        public void AddMetaDataRules(BusinessRules rules, Csla.Core.FieldManager.FieldDataManager manager, CPMetadataMode mode)
        {
            AddMetaDataRules(rules, manager, mode, "default");
        }

        /// <summary>
        /// Add custom metadata rules to the specified business rules object.
        /// </summary>
        /// <param name="rules">An existing business rules object.</param>
        /// <param name="manager">The field data manager that will provide
        /// the properties values.</param>
        /// <param name="mode">The metadata checking mode to use.</param>
        /// <param name="ruleSet">The name of the rule set to add these
        /// metadata rules to.</param>
        public void AddMetaDataRules(BusinessRules rules, Csla.Core.FieldManager.FieldDataManager manager, CPMetadataMode mode, string ruleSet)
        {
            // An object with no registered fields gets no metadata rule, so the rule never runs on
            // an empty field manager.
            if (!manager.HasFields)
            {
                return;
            }
            rules.AddRule(new MetaDataRule(rules, manager, mode), ruleSet);
        }

        protected void DataPortal_Fetch(Criteria criteria)
        {
            // The company profile is checked before any data is read.
            ITDFlagUtility.Validate(criteria.ITDFlag);

            // Change events stay off and the list is made writable only for the reload. The list
            // is locked again and events return at the end, so listeners see no per-item adds. An
            // exception in between leaves the list writable and silent.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            this.ClearItems();

            IEnumerable<MetaDataEntityDTO> response = criteria.Repository.Get(criteria);

            foreach (MetaDataEntityDTO item in response)
            {
                this.Add(MetaDataEntity.GetItem(item, criteria.ITDFlag, criteria.Language, criteria.Template));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
    }
}
