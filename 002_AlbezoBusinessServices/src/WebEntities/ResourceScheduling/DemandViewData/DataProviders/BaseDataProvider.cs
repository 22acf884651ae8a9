/*
 * Gathers extra column values for demand-view rows by handing the work to sub-providers and
 * merging their answers per entity. GetAsync checks its arguments and calls GetColumnsData. That
 * method asks GetDataSubProviders for one sub-provider per distinct entity column provider
 * (GetEntitySubProviders) and one per UDF entity that has matching columns (GetUDFSubProviders).
 * It runs them concurrently and folds each result into Entities with MergeAttributes. Derived
 * constructors set EntityTypes and SubProviderFactory, and optionally UDFEntities.
 * ProviderDemandType is fixed at construction and decides which rows UDF sub-providers receive.
 * Entities lives on the instance, and each merge builds on its current value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataProviders
{
    /// <summary>
    /// Base provider for DemandView data.
    /// </summary>
    public abstract class BaseDataProvider : IDemandViewDataProvider
    {
        /// <summary>
        /// Entities.
        /// </summary>
        protected IEnumerable<ResourceDemandModel> Entities { get; private set; } = new List<ResourceDemandModel>();

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseDataProvider" /> class.
        /// </summary>
        /// <param name="providerDemandType">The provider demand.</param>
        public BaseDataProvider(DemandType providerDemandType)
        {
            // The demand type cannot change after this point; GetUDFSubProviders compares it with
            // each row's ItemType and gives ResourceDemand its own row rule.
            this.ProviderDemandType = providerDemandType;
        }

        /// <summary>
        /// Gets the entity types.
        /// </summary>
        /// <value>
        /// The entity types.
        /// </value>
        protected IEnumerable<AlbezoEntity> EntityTypes { get; set; }

        /// <summary>
        /// Gets the sub-provider factory.
        /// </summary>
        /// <value>
        /// The sub-provider factory.
        /// </value>
        protected IDemandViewSubProviderFactory SubProviderFactory { get; set; }

        /// <summary>
        /// Gets the udf entities.
        /// </summary>
        /// <value>
        /// The udf entities.
        /// </value>
        protected IDictionary<UDFEntity, Tuple<string, string>> UDFEntities { get; set; }

        /// <summary>
        /// Asynchronously retrieves column data for the specified columns and entities.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="columns">The columns to fetch data for.</param>
        /// <param name="entities">The entities used to fetch column data.</param>
        public async Task<IEnumerable<ResourceDemandModel>> GetAsync(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, IEnumerable<ResourceDemandModel> entities)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            columns.ArgumentIsNotNull(nameof(columns));
            entities.ArgumentIsNotNull(nameof(entities));

            // The result is the merged Entities, not the rows passed in; those rows only decide
            // which rows UDF sub-providers receive.
            return await this.GetColumnsData(executionContext, columns, entities).ConfigureAwait(false);
        }

        /// <summary>
        /// Gets the type of the provider demand.
        /// </summary>
        /// <value>
        /// The type of the provider demand.
        /// </value>
        public DemandType ProviderDemandType { get; }

        /// <summary>
        /// Gets the columns data.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="columns">The columns.</param>
        /// <param name="entities">The entities.</param>
        /// <returns></returns>
        protected async Task<IEnumerable<ResourceDemandModel>> GetColumnsData(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, IEnumerable<ResourceDemandModel> entities)
        {
            var dataSubProviders = this.GetDataSubProviders(executionContext, columns, entities);

            // With no sub-providers nothing is fetched and the current Entities is returned as is,
            // which is an empty list on a new instance.
            if (!dataSubProviders.Any())
            {
                return this.Entities;
            }

            // Select is deferred; WhenAll enumerates it once, calling every sub-provider's
            // GetAsync so the calls run concurrently rather than one after another.
            var tasks = dataSubProviders.Select(x => x.GetAsync());

            try
            {
                var results = await System.Threading.Tasks.Task.WhenAll(tasks).ConfigureAwait(false);

                // Merging starts only after every task has finished and handles one result at a
                // time, so this loop never writes Entities from two threads at once.
                foreach (var result in results)
                {
                    this.MergeAttributes(result);
                }

                return this.Entities;
            }
            catch (Exception e)
            {
                // Awaiting WhenAll surfaces one inner exception; if an AggregateException still
                // arrives, Flatten lifts its nested inner exceptions to one level, and any other
                // exception is rethrown as the same object.
                throw (e as AggregateException)?.Flatten() ?? e;
            }
        }

        /// <summary>
        /// Gets the data sub providers.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="columns">The columns.</param>
        /// <param name="entities">The entities.</param>
        /// <returns></returns>
        protected IEnumerable<IDemandViewDataSubProvider> GetDataSubProviders(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, IEnumerable<ResourceDemandModel> entities)
        {
            var result = new List<IDemandViewDataSubProvider>();

            // No columns means no work; the empty list makes GetColumnsData return Entities
            // directly.
            if (!columns.Any())
            {
                return result;
            }

            var entitySubProviders = this.GetEntitySubProviders(executionContext, columns);

            // A null or empty result from either step is skipped, so a derived class may yield
            // nothing for one kind of column.
            if (entitySubProviders != null && entitySubProviders.Any())
            {
                result.AddRange(entitySubProviders);
            }

            // UDF sub-providers come after the entity ones, so they run in the same WhenAll batch
            // and their results are merged after the entity results.
            var udfSubProviders = this.GetUDFSubProviders(executionContext, columns, entities);

            if (udfSubProviders != null && udfSubProviders.Any())
            {
                result.AddRange(udfSubProviders);
            }

            return result;
        }

        /// <summary>
        /// Gets the entity sub providers.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="columns">The columns.</param>
        /// <returns></returns>
        protected IEnumerable<IDemandViewDataSubProvider> GetEntitySubProviders(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns)
        {
            var dataSubProviders = new List<IDemandViewDataSubProvider>();

            if (!columns.Any())
            {
                return dataSubProviders;
            }

            // A column counts as an entity column when at least one of its providers names an
            // entity in EntityTypes; Contains throws if a derived class leaves EntityTypes null.
            var entityColumns = columns.Where(x => x.ColumnProviders != null && x.ColumnProviders.Any(y => this.EntityTypes.Contains(y.Entity)));

            if (entityColumns.Any())
            {
                // Only the matching providers are collected; providers on the same column that
                // name other entities are dropped here.
                var providers = new List<DemandViewColumnProviderModel>(
                        entityColumns.ToList().SelectMany(c => c.ColumnProviders.Where(cp => this.EntityTypes.Contains(cp.Entity))));

                // Each remaining provider, after Distinct with the model's own equality, gets
                // every entity column that has a provider with the same Entity and Provider pair.
                // For example, with columns A (Opportunity, X) and B (Opportunity, X and Request,
                // Y), provider (Opportunity, X) receives A and B and provider (Request, Y)
                // receives B.
                providers.Distinct().ToList().ForEach(p =>
                {
                    dataSubProviders.Add(
                        this.SubProviderFactory.Get(executionContext, entityColumns.Where(c => c.ColumnProviders != null && c.ColumnProviders.Any(cp => cp.Entity == p.Entity && cp.Provider == p.Provider)).ToList(), p.Entity, p.Provider, this.ProviderDemandType));
                });
            }

            return dataSubProviders;
        }

        /// <summary>
        /// Gets the udf sub providers.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="columns">The columns.</param>
        /// <param name="entities">The entities.</param>
        /// <returns></returns>
        protected IEnumerable<IDemandViewDataSubProvider> GetUDFSubProviders(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, IEnumerable<ResourceDemandModel> entities)
        {
            var dataSubProviders = new List<IDemandViewDataSubProvider>();

            if (!columns.Any())
            {
                return dataSubProviders;
            }

            // When the derived class leaves UDFEntities null or empty, UDF columns get no
            // sub-providers.
            if (this.UDFEntities != null && this.UDFEntities.Any())
            {
                // In each entry, Item1 is the prefix matched against AliasName and UDFItems, and
                // Item2 names the row attribute whose Guid must be non-empty, or is empty to
                // require an EntityId instead.
                foreach (var udfEntity in this.UDFEntities)
                {
                    var udfColumns = columns.Where(x =>
                    {
                        // UDFItems is a comma-separated list whose entries are matched by prefix,
                        // like AliasName; a null, empty or empty-Guid value counts as no items.
                        var udfItems = !x.UDFItems.IsNullOrEmptyOrEmptyGuid() ? x.UDFItems.Split(',') : new string[0];

                        if (x.IsUDF)
                        {
                            // A UDF column matches when its alias starts with the prefix plus Text
                            // or Code. For any key but ResourceRequestTask, one of its items may
                            // match instead. For example, prefix Opportunity matches the alias
                            // OpportunityText3.
                            if (x.AliasName.StartsWith($"{udfEntity.Value.Item1}Text", StringComparison.OrdinalIgnoreCase) ||
                                x.AliasName.StartsWith($"{udfEntity.Value.Item1}Code", StringComparison.OrdinalIgnoreCase) ||
                                (udfEntity.Key != UDFEntity.ResourceRequestTask && (udfItems.Any(u => u.StartsWith($"{udfEntity.Value.Item1}Text", StringComparison.OrdinalIgnoreCase)) ||
                                 udfItems.Any(u => u.StartsWith($"{udfEntity.Value.Item1}Code", StringComparison.OrdinalIgnoreCase)))))
                            {
                                // ResourceRequestTask only takes Task-level columns, and
                                // ResourceRequestProject only takes columns that are not at Task
                                // level.
                                if (udfEntity.Key != UDFEntity.ResourceRequestTask || x.EntityLevel.Equals("Task", StringComparison.OrdinalIgnoreCase))
                                {
                                    if (udfEntity.Key != UDFEntity.ResourceRequestProject || !x.EntityLevel.Equals("Task", StringComparison.OrdinalIgnoreCase))
                                    {
                                        // For the Project and Task keys, a column that pairs this
                                        // prefix with ResourceRequest entries, in its alias or its
                                        // items, is rejected.
                                        if ((udfEntity.Key != UDFEntity.Project && udfEntity.Key != UDFEntity.Task) ||
                                            (!(x.AliasName.StartsWith($"{udfEntity.Value.Item1}Text", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("ResourceRequestText", StringComparison.OrdinalIgnoreCase))) &&
                                             !(x.AliasName.StartsWith($"{udfEntity.Value.Item1}Code", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("ResourceRequestCode", StringComparison.OrdinalIgnoreCase))) &&
                                             !(x.AliasName.StartsWith("ResourceRequestText", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith($"{udfEntity.Value.Item1}Text", StringComparison.OrdinalIgnoreCase))) &&
                                             !(x.AliasName.StartsWith("ResourceRequestCode", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith($"{udfEntity.Value.Item1}Code", StringComparison.OrdinalIgnoreCase))) &&
                                             !(udfItems.Any(u => u.StartsWith("ResourceRequest", StringComparison.OrdinalIgnoreCase)) && udfItems.Any(u => u.StartsWith($"{udfEntity.Value.Item1}", StringComparison.OrdinalIgnoreCase)))))
                                        {
                                            // ProjectTask rejects columns that pair its prefix
                                            // with Task entries, or ResourceRequest entries with
                                            // Task entries, across alias and items.
                                            if (udfEntity.Key != UDFEntity.ProjectTask ||
                                                (!(x.AliasName.StartsWith($"{udfEntity.Value.Item1}", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("Task", StringComparison.OrdinalIgnoreCase))) &&
                                                 !(x.AliasName.StartsWith("Task", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith($"{udfEntity.Value.Item1}", StringComparison.OrdinalIgnoreCase))) &&
                                                 !(udfItems.Any(u => u.StartsWith("ResourceRequest", StringComparison.OrdinalIgnoreCase)) && udfItems.Any(u => u.StartsWith("Task", StringComparison.OrdinalIgnoreCase)))))
                                            {
                                                // The Task key rejects columns that mix Project and
                                                // Task Text or Code fields across alias and items.
                                                if (udfEntity.Key != UDFEntity.Task ||
                                                    (!(x.AliasName.StartsWith("ProjectText", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("TaskText", StringComparison.OrdinalIgnoreCase))) &&
                                                     !(x.AliasName.StartsWith("ProjectCode", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("TaskCode", StringComparison.OrdinalIgnoreCase))) &&
                                                     !(x.AliasName.StartsWith("TaskText", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("ProjectText", StringComparison.OrdinalIgnoreCase))) &&
                                                     !(x.AliasName.StartsWith("TaskCode", StringComparison.OrdinalIgnoreCase) && udfItems.Any(u => u.StartsWith("ProjectCode", StringComparison.OrdinalIgnoreCase))) &&
                                                     !(udfItems.Any(u => u.StartsWith("TaskText", StringComparison.OrdinalIgnoreCase)) && udfItems.Any(u => u.StartsWith("ProjectText", StringComparison.OrdinalIgnoreCase))) &&
                                                     !(udfItems.Any(u => u.StartsWith("TaskCode", StringComparison.OrdinalIgnoreCase)) && udfItems.Any(u => u.StartsWith("ProjectCode", StringComparison.OrdinalIgnoreCase)))))
                                                {
                                                    // With the prefix Resource and the first check
                                                    // above, only columns whose alias starts with
                                                    // ResourceText or ResourceCode and whose UDFItems is
                                                    // empty survive. For example, alias ResourceText1
                                                    // with no items is kept, but with items
                                                    // ResourceText1,ResourceText2 it is dropped.
                                                    if (udfEntity.Key == UDFEntity.Resource)
                                                    {
                                                        return !(x.AliasName.StartsWith("ResourceCode", StringComparison.OrdinalIgnoreCase) && udfItems.Any()) &&
                                                               !(x.AliasName.StartsWith("ResourceText", StringComparison.OrdinalIgnoreCase) && udfItems.Any()) &&
                                                               !(udfItems.Any() && udfItems.Any(u => u.StartsWith("ResourceText", StringComparison.OrdinalIgnoreCase))) &&
                                                               !(udfItems.Any() && udfItems.Any(u => u.StartsWith("ResourceCode", StringComparison.OrdinalIgnoreCase)));
                                                    }

                                                    return true;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        return false;
                    });

                    // udfColumns is a deferred query, so the filter above runs again each time
                    // this line or the factory enumerates it.
                    if (udfColumns.Any())
                    {
                        // The factory gets the mapping entry and only the rows that belong to this
                        // provider, also passed as a deferred query.
                        dataSubProviders.Add(this.SubProviderFactory.Get(executionContext, udfColumns, udfEntity, entities.Where(x =>
                        {
                            // A ResourceDemand provider keeps any row whose ItemType and
                            // ResourceId attributes are both non-null, whatever its ItemType.
                            if (this.ProviderDemandType == DemandType.ResourceDemand && x.Attributes["ItemType"] != null && x.Attributes["ResourceId"] != null)
                            {
                                return true;
                            }

                            // Other rows must have an ItemType equal to the demand type's enum
                            // name, ignoring case.
                            if (string.Equals(x.Attributes["ItemType"]?.ToString(), this.ProviderDemandType.ToString(), StringComparison.OrdinalIgnoreCase))
                            {
                                // When an id attribute is named, the row needs that key holding a
                                // boxed Guid that is not empty; when none is named, it needs an
                                // EntityId. For example, the Opportunity provider keeps a row with
                                // ItemType Opportunity and a non-empty ParentId.
                                return udfEntity.Value.Item2.IsNullOrEmptyOrEmptyGuid() ? x.EntityId.HasValue : x.Attributes.ContainsKey(udfEntity.Value.Item2) && !((Guid)x.Attributes[udfEntity.Value.Item2]).Equals(Guid.Empty);
                            }

                            return false;
                        })));
                    }
                }
            }

            return dataSubProviders;
        }

        /// <summary>
        /// Merges the attributes.
        /// </summary>
        /// <param name="entities">The entities.</param>
        protected void MergeAttributes(IEnumerable<ResourceDemandModel> entities)
        {
            // An empty result leaves Entities untouched, so a sub-provider that returns no rows
            // changes nothing.
            if (!entities.Any())
            {
                return;
            }

            // Rows are grouped by EntityId, and each group's attribute dictionaries are joined
            // into one. For example, Entities {E1: A=1} merged with {E1: B=2, E2: C=3} gives {E1:
            // A=1, B=2; E2: C=3}. The same attribute name twice for one EntityId makes
            // ToDictionary throw. The final Select is deferred, so each enumeration of Entities
            // builds new models.
            this.Entities = this.Entities.Concat(entities).ToLookup(x => x.EntityId, x => x.Attributes).Select(x => new ResourceDemandModel { EntityId = x.Key, Attributes = x.SelectMany(y => y).ToDictionary(z => z.Key, z => z.Value) });
        }
    }
}
