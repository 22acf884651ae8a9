/*
 * Turns a saved Cognos dataset into report output. Fetch loads the dataset's XML specification
 * through a content-manager session and reads the data items of the query the list refers to,
 * giving each a unique sanitized name. It then makes sure a data module for the dataset exists in
 * the user's My Folders, creating or updating it over the REST connection. Next it rewrites the
 * specification so every item reads from that module, runs it through the report service and
 * returns the first output page. The module has to be in place before the rewrite, because the
 * rewrite copies the module's search path into the spec. The only state kept between calls is the
 * lazily built reserved-word set.
 */
#region Directives

using Albezo.CommonServices.BO;

using cognosdotnet_10_2;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml;

#endregion Directives

namespace Albezo.CommonServices.Cognos.OData
{
    /// <summary>
    /// Provides a method for running a resource's saved Search datasets and returning the report output.
    /// </summary>
    public partial class ODataFetcher
    {
        #region Private Instance Fields

        /// <summary>
        /// Source of the content-manager session used for every store query; set once in the
        /// constructor and never null afterwards.
        /// </summary>
        private readonly CognosUtils _cognosUtils;
        /// <summary>
        /// Starts null and is filled on the first call to ReservedFieldNames, then reused by every
        /// later SanitizeString call on this instance.
        /// </summary>
        private HashSet<string> _reservedFieldNames;

        #endregion Private Instance Fields

        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ODataFetcher"/> class.
        /// </summary>
        /// <param name="cognosUtils"> The CognosUtils instance. </param>
        /// <exception cref="ArgumentNullException"> Thrown when <paramref name="cognosUtils"/> is null. </exception>
        public ODataFetcher(CognosUtils cognosUtils)
        {
            // Fails fast so Fetch never has to check for a missing helper.
            _cognosUtils = cognosUtils ?? throw new ArgumentNullException(nameof(cognosUtils));
        }

        #endregion Public Constructors

        #region Public Methods

        /// <summary>
        /// Asynchronously fetches the report output for the specified dataset ID and context.
        /// </summary>
        /// <param name="resourceId"> The resource identifier. </param>
        /// <param name="sno"> The session identifier. </param>
        /// <param name="dataSetId"> The dataset identifier. </param>
        /// <returns>
        /// A task that returns the first output page of the report as a string.
        /// </returns>
        public async Task<string> Fetch(Guid resourceId, Guid sno, string dataSetId)
        {
            // The using block disposes the session on every exit, including the early null returns
            // below, which skip the explicit logoff.
            using (var contentManagerService = _cognosUtils.GetContentManagerService1(sno))
            {
                // A missing dataset makes Fetch return null rather than throw, and each later
                // structural check follows the same rule.
                var dataSet = LoadDataSet(dataSetId, contentManagerService);
                if (dataSet == null)
                {
                    return null;
                }

                var dataSetSpec = new XmlDocument();
                dataSetSpec.LoadXml(dataSet.Specification);
                var nsmgr = new XmlNamespaceManager(dataSetSpec.NameTable);
                // XPath cannot match default-namespace elements without a prefix, so the cns
                // prefix is bound to the namespace URI of the document's first child node and used
                // in every query below.
                nsmgr.AddNamespace("cns", dataSetSpec.FirstChild.NamespaceURI);

                // Only the refQuery of the first list element is used; the query it names supplies
                // the data items.
                var queryName = dataSetSpec.SelectSingleNode("//cns:list/@refQuery", nsmgr)?.Value;
                if (queryName == null)
                {
                    return null;
                }

                // Takes every dataItem under that named query, in document order; this order is
                // relied on later when nodes are paired with their DataSetDataItem.
                var dataNodes = dataSetSpec.SelectNodes("//cns:query[@name='" + queryName + "']//cns:dataItem", nsmgr)?.OfType<XmlElement>().ToList();
                if (dataNodes == null)
                {
                    return null;
                }

                // Build a dictionary to count the number of times a particular named dataitem occurs
                // so we can uniquify the names we send to cognos.  The reason we need to do this is that
                // Search can include duplicate fields, whereas Cognos data models can not.
                var nameCount = new Dictionary<string, int>();

                // ToList forces the lambda to run once per node in order, so nameCount sees names
                // in document order. For three items named Amount the results are Amount, Amount_1
                // and Amount_2.
                var allDataItems = dataNodes
                    .Select(element =>
                    {
                        // Duplicates are counted after sanitizing, so "Order Date" and
                        // "Order.Date" both become Order_Date, and the second is renamed
                        // Order_Date_1.
                        var name = SanitizeString(element.GetAttribute("name"));
                        if (nameCount.ContainsKey(name))
                        {
                            // Name exists, add count to name and increment count.
                            var orgName = name;
                            // Uses the count before it is incremented: the second occurrence gets
                            // suffix _1 and the third gets _2.
                            name = name + string.Format("_{0}", nameCount[name]);

                            nameCount[orgName] += 1;
                        }
                        else
                        {
                            // Name doesn't exist, initialize the count at 1.
                            nameCount[name] = 1;
                        }
                        // A missing or empty RS_dataUsage attribute falls back to "0" so the
                        // Convert.ToInt32 below always gets a number.
                        var usage = element.SelectSingleNode("descendant::cns:XMLAttribute[@name='RS_dataUsage']/@value", nsmgr)?.Value;
                        if (string.IsNullOrEmpty(usage))
                        {
                            usage = "0";
                        }
                        // Name keeps the raw attribute, which is later matched against refDataItem
                        // values. A missing RS_dataType becomes 0, since Convert.ToInt32 of a null
                        // string returns 0.
                        return new DataSetDataItem
                        {
                            SanitizedName = name,
                            Name = element.GetAttribute("name"),
                            Label = element.GetAttribute("label") == "" ? element.GetAttribute("name") : element.GetAttribute("label"),
                            DataType = Convert.ToInt32(element.SelectSingleNode("descendant::cns:XMLAttribute[@name='RS_dataType']/@value", nsmgr)?.Value),
                            DataUsage = Convert.ToInt32(usage),
                            Aggregate = "none"
                        };
                    }).ToList();

                // The query name is still cleaned of punctuation but keeps reserved words
                // unsuffixed, so a query called count stays count.
                var query = SanitizeString(queryName, true);

                // which DataSetDataItems are actually used in this data set?
                string[] dataSetDataItems = dataSetSpec.SelectNodes("//cns:list//cns:dataItemValue", nsmgr)?.OfType<XmlElement>().Select(el => el.GetAttribute("refDataItem"))?.ToArray();
                // The module receives only the items the list actually shows, matched on raw name;
                // the report spec below still rewrites every item of the query.
                if (dataSetDataItems == null)
                {
                    return null;
                }

                // This spec is both what a new module is created from and what an existing module
                // is compared against.
                var newDataModule = new DataModuleSpec(new DataSetMetadata
                {
                    DataItems = allDataItems.Where(item => dataSetDataItems.Contains(item.Name)).ToList(),
                    QueryName = query,
                    Id = dataSet.Id,
                    Path = dataSet.Path,
                    Name = dataSet.Name,
                    Ancestors = dataSet.Ancestors
                });

                // Find the Id of the user's My Folder
                var folderId = GetUserStorageFolderId(contentManagerService, resourceId);

                // Modules are looked up by dataset Id as their name, so each dataset has at most
                // one module per user folder that this code finds.
                module module = GetDataModule(contentManagerService, folderId, dataSet.Id);
                if (module != null)
                {
                    // The data module already exists, update it's spec if it has changed
                    var module_spec = await GetDataModule(sno, module.storeID.value.Value).ConfigureAwait(false);
                    // An update is pushed only when the stored module's query subject items differ
                    // from the new spec's, so an unchanged module is left alone.
                    if (module_spec.QuerySubjectItems() != newDataModule.QuerySubjectItems())
                    {
                        await UpdateDataModule(sno, module.storeID.value.Value, newDataModule).ConfigureAwait(false);
                    }
                }
                else
                {
                    // The module doesn't exist, create it
                    await CreateDataModule(sno, newDataModule, folderId).ConfigureAwait(false);

                    // The module is queried again after creation because CreateReportSpecification
                    // needs its content-store search path.
                    module = GetDataModule(contentManagerService, folderId, dataSet.Id);
                }

                // allDataItems and dataNodes are passed together because they are in the same
                // order, and CreateReportSpecification pairs them by position.
                var reportSpec = CreateReportSpecification(allDataItems, dataNodes, nsmgr, dataSet, query, dataSetSpec, queryName, module);

                // Runs synchronously on the same session header, so this call blocks until polling
                // finishes.
                var report = ExecuteReport(contentManagerService, reportSpec);

                contentManagerService.logoff();

                return report;
            }
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Maps the SDK's dataSet2 onto the local DataSet, flattening each wrapped property to its
        /// value; a null input gives null.
        /// </summary>
        private static DataSet ConvertToDataSet(dataSet2 value)
        {
            if (value == null)
            {
                return null;
            }

            return new DataSet
            {
                Ancestors = value.ancestors.value.Select(a => new Ancestor(a.storeID.Value, a.searchPath, a.title,
                    a.objectClass)),
                Id = value.storeID.value.Value,
                Name = value.defaultName.value,
                Path = value.searchPath.value,
                Specification = value.specification.value
            };
        }

        /// <summary>
        /// Each REST helper opens its own connection authenticated with the session id before
        /// making its single call.
        /// </summary>
        private static async Task CreateDataModule(Guid sessionId, DataModuleSpec dataModule, string folderId)
        {
            var cognosRestApiConnection = new CognosRestApiConnection();
            await cognosRestApiConnection.Connect(sessionId).ConfigureAwait(false);
            await cognosRestApiConnection.CreateDataModule(dataModule, folderId).ConfigureAwait(false);
        }

        /// <summary>
        /// Edits dataSetSpec in place so it reads from the data module instead of the dataset's own
        /// source, then wraps the resulting XML as a report specification.
        /// </summary>
        private static reportServiceReportSpecification CreateReportSpecification(
                    List<DataSetDataItem> allDataItems,
                    List<XmlElement> dataNodes,
                    XmlNamespaceManager nsmgr,
                    DataSet dataSet, string query,
                    XmlDocument dataSetSpec,
                    string queryName,
                    module module)
        {
            // Use a Dictionary to lookup DataSetDataItems by their source node
            Dictionary<XmlElement, DataSetDataItem> items = dataNodes.Zip(allDataItems, (n, i) => new { n, i }).ToDictionary(p => p.n, p => p.i);

            // Each node must be a key in items; the dictionary is built from the same nodes in the
            // same order, so nodes sharing a raw name still map to their own uniquified item.
            foreach (XmlElement node in dataNodes)
            {
                // fixup the expression node
                DataSetDataItem dataItem = items[node];

                // When a data item has no expression element, SetInnerText does nothing and only
                // the aggregate attributes are set.
                var expressionNode = node.SelectSingleNode("descendant::cns:expression", nsmgr);

                // For dataset Id abc, query Q1 and item Order_Date this gives
                // [C].[C_abc].[Q1_0].[Order_Date], so the name must match the SanitizedName the
                // module was built with.
                string exp = "[C].[C_" + dataSet.Id + "].[" + query + "_0].[" + dataItem.SanitizedName + "]";
                expressionNode.SetInnerText(exp);

                // ensure every dataitem has an aggregate and rollupAggregate attribute
                node.SetAttribute("aggregate", "none");
                // Both aggregates are forced to none, matching the Aggregate value given to every
                // DataSetDataItem.
                node.SetAttribute("rollupAggregate", "none");
            }

            // remove the source node
            var sourceNode = dataSetSpec.SelectSingleNode("//cns:query[@name='" + queryName + "']//cns:source", nsmgr);
            // The query's source is replaced with an empty model element, so data comes from the
            // model named by modelPath.
            sourceNode?.SetInnerXml("<model />");

            // remove the different filters
            var detailFilter = dataSetSpec.SelectSingleNode("//cns:query[@name='" + queryName + "']/cns:detailFilters", nsmgr);
            // Detail and summary filters are dropped; either one may be missing, and then nothing
            // happens.
            detailFilter?.ParentNode?.RemoveChild(detailFilter);

            var summaryFilters = dataSetSpec.SelectSingleNode("//cns:query[@name='" + queryName + "']/cns:summaryFilters", nsmgr);
            summaryFilters?.ParentNode?.RemoveChild(summaryFilters);

            var modelPath = dataSetSpec.SelectSingleNode("//cns:modelPath", nsmgr);
            // Points the spec at the module found or created in Fetch.
            modelPath?.SetInnerText(module.searchPath.value ?? "");

            // A plain text replace that only matches a bare modelPath start tag with no attributes
            // or prefix. Setting InnerXml reparses the whole document, so node references taken
            // earlier are no longer part of it.
            dataSetSpec.InnerXml = dataSetSpec.InnerXml.Replace("<modelPath>", "<modelPath type=\"module\">");

            return new reportServiceReportSpecification
            {
                value = new specification()
                {
                    Value = dataSetSpec.OuterXml
                }
            };
        }

        /// <summary>
        /// Copies the content-manager session header onto the report service so the run uses the
        /// same login.
        /// </summary>
        private string ExecuteReport(contentManagerService1 contentManagerService, reportServiceReportSpecification reportSpec)
        {
            var reportService = CognosGlobal.ReportService;
            reportService.biBusHeaderValue = contentManagerService.biBusHeaderValue;

            var options = GetOptions();

            // Runs with no parameter values and then keeps calling wait on the primary request
            // while the status is working or accepted.
            var reply = reportService.runSpecification(reportSpec, new parameterValue[] { }, options);
            while (reply.status.Equals(asynchReplyStatusEnum.working) || reply.status.Equals(asynchReplyStatusEnum.accepted))
            {
                reply = reportService.wait(reply.primaryRequest, new parameterValue[] { }, options);
            }

            // Returns the first page of the first report-output detail, or null when the reply has
            // none.
            return reply.details.OfType<asynchDetailReportOutput>()
                .Select(o => o.outputPages).FirstOrDefault()?.FirstOrDefault();
        }

        /// <summary>
        /// Reads the stored module's spec over REST, unlike the overload below, which queries the
        /// content store for the module object.
        /// </summary>
        private static async Task<DataModuleSpec> GetDataModule(Guid sessionId, string dataModuleId)
        {
            var cognosRestApiConnection = new CognosRestApiConnection();
            await cognosRestApiConnection.Connect(sessionId).ConfigureAwait(false);
            return await cognosRestApiConnection.GetModule(dataModuleId).ConfigureAwait(false);
        }

        /// <summary>
        /// Searches one folder, by store id, for a module named after the dataset; the cast assumes
        /// a match is a module, and no match gives null.
        /// </summary>
        private static module GetDataModule(contentManagerService1 contentManagerService, string folderId, string dataSetId)
        {
            var path = new searchPathMultipleObject()
            {
                Value = "storeID(\"" + folderId + "\")/module[@name='" + dataSetId + "']"
            };

            // searchPath is requested because Fetch later writes it into the report spec's
            // modelPath.
            var properties = new propEnum[]
            {
                propEnum.searchPath, propEnum.title
            };

            var sorts = new sort[]
            {
                new sort
                {
                    order = orderEnum.ascending,
                    propName = propEnum.specification
                }
            };

            return (module) contentManagerService.query(
                path, properties, sorts, new queryOptions()).FirstOrDefault();
        }

        /// <summary>
        /// Asks for XML output wrapped as an output page, with xlinks off, and sets both
        /// waitForCompletion and pollingInterval to 30.
        /// </summary>
        private option[] GetOptions()
        {
            var runOptionBoolean1 = new runOptionBoolean
            {
                name = runOptionEnum.xlinkData,
                value = false
            };

            var runOptionBoolean2 = new runOptionBoolean
            {
                name = runOptionEnum.xlinkReports,
                value = false
            };

            var runOptionStringArray = new runOptionStringArray
            {
                name = runOptionEnum.acceptPage,
                value = new[] { "XML" }
            };

            var runOptionOutputEncapsulation = new runOptionOutputEncapsulation
            {
                name = runOptionEnum.outputEncapsulation,
                value = outputEncapsulationEnum.outputPage
            };

            var asynchOptionInt1 = new asynchOptionInt
            {
                name = asynchOptionEnum.waitForCompletion,
                value = 30
            };

            var asynchOptionInt2 = new asynchOptionInt
            {
                name = asynchOptionEnum.pollingInterval,
                value = 30
            };

            return new option[]
            {
                runOptionBoolean1,
                runOptionBoolean2,
                runOptionStringArray,
                runOptionOutputEncapsulation,
                asynchOptionInt1,
                asynchOptionInt2
            };
        }

        /// <summary>
        /// Builds the user's CAMID from the Albezo namespace and the upper-cased resource GUID,
        /// then looks for the folder named My Folders.
        /// </summary>
        private static string GetUserStorageFolderId(contentManagerService1 contentManagerService, Guid resourceId)
        {
            var myFoldersPath = new searchPathMultipleObject()
            {
                Value = "CAMID(\"Albezo:" + resourceId.ToString().ToUpper() + "\")/folder[@name='My Folders']"
            };

            var properties = new propEnum[]
            {
                propEnum.searchPath
            };

            var sorts = new sort[]
            {
                new sort
                {
                    order = orderEnum.ascending,
                    propName = propEnum.specification
                }
            };

            var myFolders = contentManagerService.query(
                myFoldersPath, properties, sorts, new queryOptions()).FirstOrDefault();

            if (myFolders != null)
            {
                // Returns the store id, which GetDataModule and CreateDataModule use as the folder
                // id.
                return myFolders.storeID.value.Value;
            }

            // An empty string is returned when the folder is not found; callers still pass it on
            // as the folder id.
            return string.Empty;
        }

        /// <summary>
        /// All entries are lower case, because SanitizeString lower-cases its input before the
        /// lookup.
        /// </summary>
        private HashSet<string> ReservedFieldNames()
        {
            return _reservedFieldNames ?? (_reservedFieldNames = new HashSet<string>
                {
                    "abs",
                    "aggregate",
                    "and",
                    "auto",
                    "average",
                    "avg",
                    "between",
                    "case",
                    "cast",
                    "ceil",
                    "ceiling",
                    "char",
                    "coalesce",
                    "contains",
                    "corr",
                    "count",
                    "date",
                    "day",
                    "dec",
                    "decimal",
                    "default",
                    "descendants",
                    "distinct",
                    "double",
                    "else",
                    "end",
                    "equals",
                    "escape",
                    "except",
                    "exp",
                    "filter",
                    "float",
                    "floor",
                    "for",
                    "generate",
                    "hierarchize",
                    "hour",
                    "if",
                    "in",
                    "insert",
                    "int",
                    "integer",
                    "intersect",
                    "interval",
                    "left",
                    "level",
                    "lookup",
                    "lower",
                    "max",
                    "maximum",
                    "median",
                    "member",
                    "min",
                    "minimum",
                    "minute",
                    "mod",
                    "month",
                    "null",
                    "number",
                    "number",
                    "or",
                    "order",
                    "overlaps",
                    "percentage",
                    "percentile",
                    "period",
                    "position",
                    "power",
                    "precedes",
                    "prefilter",
                    "quantile",
                    "quartile",
                    "rank",
                    "right",
                    "role",
                    "row",
                    "schema",
                    "second",
                    "second",
                    "session",
                    "set",
                    "smallint",
                    "space",
                    "sqrt",
                    "start",
                    "state",
                    "string",
                    "substring",
                    "succeeds",
                    "then",
                    "time",
                    "timestamp",
                    "total",
                    "trim",
                    "tuple",
                    "union",
                    "unique",
                    "upper",
                    "user",
                    "value",
                    "varchar",
                    "variance",
                    "when",
                    "year"
                });
        }

        /// <summary>
        /// Produces a name safe for the Cognos data module, and both module items and report
        /// expressions are built from it. For example, "Sales (USD)" becomes Sales_USD.
        /// </summary>
        private string SanitizeString(string input, bool reservedWordsAllowed = false)
        {
            // Cognos folder names can't have trailing spaces, ignore.
            // They can't begin with a number either
            var escapedInput = input;
            // A reserved word returns straight away with only an underscore appended, skipping the
            // regex and trim, so count becomes count_.
            if (!reservedWordsAllowed && ReservedFieldNames().Contains(input.ToLower()))
            {
                return escapedInput + "_";
            }
            // Each run of punctuation, spaces or underscores collapses into a single underscore,
            // so "a - b" becomes a_b.
            var result = Regex.Replace(escapedInput, @"[!@#\$%\^&*()\\/><.,:""{}\[\]?\-\ \'_|]+", "_");
            // The digit and pipe checks use the original first character. "2019 Sales" becomes
            // i2019_Sales, and "|Total" becomes i_Total, because the leading pipe has already
            // turned into an underscore.
            if (char.IsDigit(input[0]) || escapedInput[0] == '|')
            {
                result = "i" + result;
            }

            // Only leading and trailing underscores are removed, so inner separators and the
            // underscore after an i prefix are kept.
            result = result.Trim(new[] { '_' });
            return result;
        }

        /// <summary>
        /// Replaces the spec of the module with the given store id over a freshly connected REST
        /// session.
        /// </summary>
        private static async Task UpdateDataModule(Guid sessionId, string dataModuleId, DataModuleSpec spec)
        {
            var cognosRestApiConnection = new CognosRestApiConnection();
            await cognosRestApiConnection.Connect(sessionId).ConfigureAwait(false);
            await cognosRestApiConnection.UpdateDataModule(dataModuleId, spec).ConfigureAwait(false);
        }

        #endregion Private Methods
    }
}
