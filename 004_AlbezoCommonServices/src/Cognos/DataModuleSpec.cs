using System;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// The JSON definition of a report server data module that reads one saved data set: module
    /// container "C", the data set used under the identifier "C_&lt;data set id&gt;" and one query
    /// subject "&lt;query&gt;_0" holding the data set's items, so that reports address an item as
    /// [C].[C_&lt;data set id&gt;].[&lt;query&gt;_0].[&lt;item&gt;]. The module is named after the
    /// data set's store id.
    /// </summary>
    public class DataModuleSpec
    {
        /// <summary>A definition as the report server returns it.</summary>
        public DataModuleSpec(JObject spec)
        {
            Spec = spec ?? throw new ArgumentNullException(nameof(spec));
        }

        /// <summary>Builds the definition of the module over the given data set.</summary>
        public DataModuleSpec(DataSetMetadata metadata)
        {
            var useId = "C_" + metadata.Id;
            Spec = new JObject
            {
                ["identifier"] = metadata.Id,
                ["label"] = metadata.Name,
                ["container"] = "C",
                ["use"] = new JArray(new JObject
                {
                    ["identifier"] = useId,
                    ["storeID"] = metadata.Id,
                    ["searchPath"] = metadata.Path,
                    ["ancestors"] = new JArray((metadata.Ancestors ?? Enumerable.Empty<Ancestor>()).Select(a => new JObject
                    {
                        ["storeID"] = a.Id,
                        ["searchPath"] = a.SearchPath,
                        ["title"] = a.Title,
                        ["objectClass"] = a.ObjectClass
                    }))
                }),
                ["querySubject"] = new JArray(new JObject
                {
                    ["identifier"] = metadata.QueryName + "_0",
                    ["label"] = metadata.Name,
                    ["ref"] = useId,
                    ["item"] = new JArray((metadata.DataItems ?? Enumerable.Empty<DataSetDataItem>()).Select(i => new JObject
                    {
                        ["queryItem"] = new JObject
                        {
                            ["identifier"] = i.SanitizedName,
                            ["label"] = i.Label,
                            // The data set's own column the item reads.
                            ["expression"] = i.Name,
                            ["datatype"] = i.DataType,
                            ["usage"] = i.DataUsage,
                            ["regularAggregate"] = i.Aggregate
                        }
                    }))
                })
            };
        }

        /// <summary>The module's name: the store id of the data set it reads.</summary>
        public string Name => (string)Spec["identifier"];

        public JObject Spec { get; }

        /// <summary>
        /// The items of every query subject as compact JSON text, so two definitions give the
        /// same text exactly when their items agree.
        /// </summary>
        public string QuerySubjectItems()
        {
            var items = (Spec["querySubject"] as JArray ?? new JArray()).Select(q => q["item"] ?? new JArray());
            return new JArray(items).ToString(Formatting.None);
        }
    }
}
