/*
 * Loads configurable field values for a set of demand rows and turns them into one attribute
 * dictionary per row, keyed by column. GetAsync runs GetColumnsData on the thread pool. That
 * method builds one data-access initializer per distinct lookup id and hands them to Fields.Get,
 * which returns XML text per id. MergeAttributes then parses each row's XML and joins its field
 * elements against the visible UDF columns. The udfEntity pair drives every step: Key picks the
 * entity kind and key format, Item1 is the name prefix matched against column aliases and field
 * ids, and Item2, when set, names the row attribute holding the lookup id.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Albezo.BusinessServices.ConfigurableFields;
using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;
using System;
using System.Collections;
using System.Globalization;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders
{
    public class ConfigurableFieldDataSubProvider : IDemandViewDataSubProvider
    {
        private readonly IEnumerable<DemandViewColumnModel> _columns;
        private readonly IEnumerable<ResourceDemandModel> _entities;
        private readonly IExecutionContext _executionContext;
        /// <summary>
        /// Key is the entity kind. Item1 is the prefix joined to field ids and matched against
        /// column aliases. Item2, when not null, empty or an empty Guid, names the attribute that
        /// holds each row's lookup id in place of EntityId.
        /// </summary>
        private readonly KeyValuePair<UDFEntity, Tuple<string, string>> _udfEntity;
        /// <summary>
        /// Fixed culture for parsing numeric and date values, so results do not depend on the
        /// thread's culture; it is also passed to every initializer.
        /// </summary>
        private readonly CultureInfo _cultureClient = new CultureInfo("en-US");
        private const string NumericType = "numeric";
        private const string DateTimeType = "datetime";
        private const string BitType = "bit";
        private const string UniqueIdentifierType = "uniqueidentifier";
        private readonly Guid _globalWorkgroupId;
        private readonly Guid _workgroupId;
        private const string Descending = "DESC";
        private const string EN_US = "en-US";

        public ConfigurableFieldDataSubProvider(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, KeyValuePair<UDFEntity, Tuple<string, string>> udfEntity, IEnumerable<ResourceDemandModel> entities)
        {
            //Validate parameters.
            columns.ArgumentIsNotNull("columns");
            // executionContext is not validated here, yet it is dereferenced below to look up
            // resource information.
            udfEntity.ArgumentIsNotNull("udfEntity");
            entities.ArgumentIsNotNull("entities");

            _executionContext = executionContext;
            // Hidden columns are dropped. The filter is deferred, so it runs again each time
            // _columns is enumerated.
            _columns = columns.Where(x => x.IsHidden == false);
            _udfEntity = udfEntity;
            _entities = entities;

            // Workgroup ids of the current resource are read once and copied into every
            // initializer.
            var resourceInformation = ResourceInformation.GetResourceInformation(_executionContext.ResourceId);
            _globalWorkgroupId = resourceInformation.GlobalWorkgroupId;
            _workgroupId = resourceInformation.WorkgroupId;
        }

        /// <summary>
        /// Loads UDF entity values whether it's calculated or not.
        /// </summary>
        public Task<IEnumerable<ResourceDemandModel>> GetAsync()
        {
            // Work runs on a thread-pool thread, and exceptions from GetColumnsData surface
            // through the returned task.
            return System.Threading.Tasks.Task.Run(() => GetColumnsData());
        }

        /// <summary>
        /// Builds one initializer per distinct lookup id. Example: three rows with ids A, A and B
        /// yield two initializers, the first one built for A and the one for B. A row whose Item2
        /// attribute is missing or not a Guid makes the lookup or cast throw.
        /// </summary>
        private IEnumerable<UDFDataAccessInitializer> CreateUdfDataAccessInitializers()
        {
            return _entities
                        .Select(
                            (ResourceDemandModel entity) =>
                            {
                                // This is the same id rule MergeAttributes uses; both must agree
                                // so that every row's id is a key of the returned data.
                                var entityId = _udfEntity.Value.Item2.IsNullOrEmptyOrEmptyGuid()
                                                   ? entity.EntityId.Value
                                                   : (Guid)entity.Attributes[_udfEntity.Value.Item2];

                                // Request rows pass their RequestType as AdditionalId, and
                                // billing-office rows pass their BillingOfficeId; other kinds pass
                                // an empty string.
                                var attributeRelatedToEntity =
                                    _udfEntity.Key == UDFEntity.Request
                                        ? entity.Attributes["RequestType"].ToString()
                                        :
                                        _udfEntity.Key == UDFEntity.BillingOffice
                                            ? entity.Attributes["BillingOfficeId"].ToString()
                                            : string.Empty;

                                return new UDFDataAccessInitializer()
                                {
                                    Entity = _udfEntity.Key,
                                    EntityId = entityId,
                                    CopyFromEntityId = Guid.Empty,
                                    ResourceId = _executionContext.ResourceId,
                                    WorkflowEnabled = false,
                                    UpdateCalculatedUDFOnSave = true,
                                    ITD = _executionContext.IsItd,
                                    CultureClient = _cultureClient,
                                    CPTempDBEntityId = entityId,
                                    ForceFullSerialization = true,
                                    ExpireCache = true,
                                    ClientSideDelta = string.Empty,
                                    IsNew = false,
                                    GlobalWorkgroupId = _globalWorkgroupId,
                                    WorkgroupId = _workgroupId,
                                    AdditionalId = attributeRelatedToEntity
                                };
                            })
                        .GroupBy(i => i.EntityId)
                        .Select(g => g.FirstOrDefault())
                        .ToList();
        }

        /// <summary>
        /// Converts a field element to a typed value chosen by the column's data type, compared
        /// case-insensitively through ToLower. A parse failure yields an empty string rather than
        /// null.
        /// </summary>
        private object GetAttributeValue(string dataType, XElement field)
        {
            switch (dataType.ToLower())
            {
                case UniqueIdentifierType:
                    // Each value element becomes an id/name pair, ordered by its text. The id
                    // comes from sharedCodeDetail when that attribute is present and non-empty,
                    // and from key otherwise; new Guid throws if the text is not a Guid. With no
                    // value elements, the result is one pair with an empty Guid and an empty name.
                    return field.Descendants("value").Any()
                        ? new List<IdentityModel<Guid>>(field.Descendants("value")
                            .OrderBy(v => v.Value.ToString())
                            .Select(f =>
                            {
                                var id = new Guid(f.Attribute("sharedCodeDetail") == null || string.IsNullOrEmpty(f.Attribute("sharedCodeDetail").Value)
                                    ? f.Attribute("key").Value
                                    : f.Attribute("sharedCodeDetail").Value);

                                return new IdentityModel<Guid>()
                                {
                                    Id = id,
                                    Name = f.Value.ToString()
                                };
                            }).ToList())
                        : new List<IdentityModel<Guid>>() { new IdentityModel<Guid> { Id = Guid.Empty, Name = string.Empty } };

                case BitType:

                    bool boolVal;
                    // Only true or false text parses, in any case; anything else, such as 1, gives
                    // an empty string.
                    return Boolean.TryParse(field.Value, out boolVal) ? boolVal : string.Empty;

                case NumericType:

                    decimal decimalVal;
                    // Parsed with en-US rules, so "1,234.5" gives 1234.5.
                    return decimal.TryParse(field.Value, NumberStyles.Number, _cultureClient, out decimalVal) ? decimalVal : string.Empty;

                case DateTimeType:

                    DateTime dateTimeVal;
                    return DateTime.TryParse(field.Value, _cultureClient, DateTimeStyles.None, out dateTimeVal) ? dateTimeVal : string.Empty;

                default:
                    // Unknown types return the element's text unchanged.
                    return field.Value;
            }

        }

        /// <summary>
        /// Returns an empty list when there are no visible columns or no rows, without calling the
        /// data layer.
        /// </summary>
        private IEnumerable<ResourceDemandModel> GetColumnsData()
        {
            var entities = new List<ResourceDemandModel>();

            //Validate parameters.
            if (!_columns.Any() || !_entities.Any())
            {
                return entities;
            }

            var udfObjects = CreateUdfDataAccessInitializers();
            // Get returns a map from lookup id to XML text that is parsed later; null or empty
            // means there is nothing to merge.
            var udfData = new Fields(null,null).Get(udfObjects);
            if (udfData != null && udfData.Count > 0)
            {
                MergeAttributes(entities, udfData);
            }
            return entities;
        }

        /// <summary>
        /// Fills entities with one model per result id. Rows are walked in input order, so the
        /// first row for a result id supplies its values.
        /// </summary>
        private void MergeAttributes(List<ResourceDemandModel> entities, IDictionary<Guid, string> udfData)
        {
            if (udfData == null || udfData.Count == 0)
            {
                return;
            }

            foreach (var entity in _entities)
            {
                // An id missing from udfData makes the indexer throw KeyNotFoundException.
                var id = _udfEntity.Value.Item2.IsNullOrEmptyOrEmptyGuid()
                                                  ? entity.EntityId.Value
                                                  : (Guid)entity.Attributes[_udfEntity.Value.Item2];
                // Every field element anywhere in the row's XML takes part in the join.
                var attrs = XElement.Parse(udfData[id]).Descendants("field").ToList();
                if (attrs.Any())
                {
                    // Pairs each qualifying column with each field whose key equals the column's
                    // key. Each pair becomes an entry named EntityLevel_AliasName, with _officeId
                    // in lowercase appended when the column has a BillingOfficeId, holding the
                    // converted value.
                    var e = _columns
                            // select only Text and Code udf columns.
                            .Where(column =>
                            {
                                // A column qualifies if it is a UDF and its alias, or any
                                // comma-separated UDFItems entry, starts with the prefix plus Text
                                // or Code, ignoring case.
                                var udfItems = column.UDFItems.IsNullOrEmptyOrEmptyGuid() ? new string[] { } : column.UDFItems.Split(',');
                                return column.IsUDF &&
                                  (column.AliasName.StartsWith(_udfEntity.Value.Item1 + "Text", StringComparison.OrdinalIgnoreCase) ||
                                   column.AliasName.StartsWith(_udfEntity.Value.Item1 + "Code", StringComparison.OrdinalIgnoreCase) ||
                                   udfItems.Any(u => u.StartsWith(_udfEntity.Value.Item1 + "Text", StringComparison.OrdinalIgnoreCase)) ||
                                   udfItems.Any(u => u.StartsWith(_udfEntity.Value.Item1 + "Code", StringComparison.OrdinalIgnoreCase)));
                            })
                            .Join(attrs,
                            //matching user defined field gets selected if the query
                            //has a SortName that starts with the user defined field Name.
                                        (column =>
                                        {
                                            // Parsed for every column, even outside billing-office
                                            // mode; a BillingOfficeId attribute that is not Guid
                                            // text throws FormatException.
                                            var billingOfficeId = entity.Attributes.ContainsKey("BillingOfficeId") ? new Guid(entity.Attributes["BillingOfficeId"].ToString()) : Guid.Empty;
                                            // Sorted so that FirstOrDefault below picks the
                                            // alphabetically first matching entry, which makes the
                                            // choice stable.
                                            var udfItemsOrderd = ((column.UDFItems.IsNullOrEmpty()) ? new string[] { } : column.UDFItems.Split(',')).OrderBy(item => item);
                                            var sortName = string.Empty;
                                            var udfPrefixes = new[] { _udfEntity.Value.Item1 + "Text", _udfEntity.Value.Item1 + "Code" };
                                            if (_udfEntity.Key == UDFEntity.BillingOffice && column.BillingOfficeId != null)
                                            {
                                                // If column.BillingOfficeId is not equal to the billingOfficeId,
                                                // append the current column package's BillingOfficeId to search for the unique field in column.UDFItems.
                                                if (column.BillingOfficeId.Equals(billingOfficeId))
                                                {
                                                    // The key is the alias, an underscore and the
                                                    // lowercase office id, the same shape as the field
                                                    // key built for that office.
                                                    sortName = column.AliasName + "_" + column.BillingOfficeId.ToString().ToLower();
                                                }
                                                else
                                                {
                                                    // Otherwise the key is the first sorted UDFItems
                                                    // entry that ends with the row's office id and
                                                    // starts with a Text or Code prefix. With no such
                                                    // entry the key is null or empty and matches no
                                                    // field key.
                                                    sortName = column.UDFItems.IsNullOrEmpty()
                                                           ? string.Empty
                                                           : udfItemsOrderd.FirstOrDefault(u => u.EndsWith(billingOfficeId.ToString(), StringComparison.OrdinalIgnoreCase) && udfPrefixes.Any(prefix => u.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)));
                                                }
                                            }
                                            else
                                            {
                                                // the aliasName for Text-fields can be 'ResourceText000000000000000000000085' or 'ResourceTextDescription'
                                                // the sortName should be always 'Resource' + id (15)
                                                sortName = !udfPrefixes.Any(prefix => column.AliasName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) && !column.UDFItems.IsNullOrEmpty()
                                                        ? udfItemsOrderd.FirstOrDefault(u => udfPrefixes.Any(prefix => u.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)))
                                                        : column.AliasName;

                                                // With prefix X, alias XText5 is kept as is, while
                                                // alias Other with UDFItems "XText2,XCode9" takes
                                                // XCode9, the first entry after sorting. Task and
                                                // Item keys then get the Task_ or Item_ prefix that
                                                // field keys carry, so XText5 for a Task becomes
                                                // Task_XText5.
                                                sortName = (_udfEntity.Key == UDFEntity.Task ? "Task_" + sortName
                                                        : _udfEntity.Key == UDFEntity.Item ? "Item_" + sortName
                                                        : sortName);
                                            }

                                            return sortName;
                                        }),
                                        (XElement field) =>
                                        {
                                            // The field key is the prefix plus the field's Id
                                            // attribute, decorated to mirror the column key.
                                            // Example: prefix X and Id Text5 give Task_XText5 or
                                            // Item_XText5, XText5_ followed by the lowercase
                                            // office id for billing offices, or XText5 for other
                                            // kinds.
                                            if (_udfEntity.Key == UDFEntity.BillingOffice)
                                            {
                                                // Reads BillingOfficeId without a ContainsKey check,
                                                // so a billing-office row lacking it throws
                                                // KeyNotFoundException.
                                                return _udfEntity.Value.Item1 + field.Attribute("Id").Value.ToString() + "_" + entity.Attributes["BillingOfficeId"].ToString().ToLower();
                                            }
                                            else if (_udfEntity.Key == UDFEntity.Task)
                                            {
                                                return "Task_" + _udfEntity.Value.Item1 + field.Attribute("Id").Value.ToString();
                                            }
                                            else if (_udfEntity.Key == UDFEntity.Item)
                                            {
                                                return "Item_" + _udfEntity.Value.Item1 + field.Attribute("Id").Value.ToString();
                                            }

                                            return _udfEntity.Value.Item1 + field.Attribute("Id").Value.ToString();
                                        },
                                        (column, field) => new KeyValuePair<string, object>(column.BillingOfficeId != null ?
                                                                                                column.EntityLevel + "_" + column.AliasName + "_" + column.BillingOfficeId.ToString().ToLower()
                                                                                                : column.EntityLevel + "_" + column.AliasName,
                                                                                          GetAttributeValue(column.DataType, field)));
                    // e is a deferred query: Any runs the join, and ToDictionary runs it again.
                    // Two pairs with the same key make ToDictionary throw ArgumentException.
                    if (e != null && e.Any())
                    {
                        // Employee results are keyed by the row's ResourceId attribute and other
                        // kinds by EntityId; the cast throws if ResourceId is absent or holds a
                        // non-Guid value.
                        var billingOfficeEntityId = _udfEntity.Key == UDFEntity.Employee
                            ? (Guid?)entity.Attributes["ResourceId"]
                            : entity.EntityId;
                        // Later rows mapping to an id that is already present are skipped.
                        if (!entities.Any(e1 => e1.EntityId.Equals(billingOfficeEntityId)))
                        {
                            entities.Add(new ResourceDemandModel()
                            {
                                EntityId = billingOfficeEntityId,
                                Attributes = e.ToDictionary(a => a.Key, a => a.Value)
                            });
                        }
                    }
                }
            }
        }
    }
}
