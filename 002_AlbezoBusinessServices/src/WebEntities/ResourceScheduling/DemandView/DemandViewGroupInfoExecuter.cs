/*
 * Builds a grouped tree of demand rows for a grid and rolls their values up from the leaves to the
 * group nodes. ExecuteGroupInfomation first loads the translated "no value" label. It then stores
 * the view model and the columns that carry an aggregate operand in instance fields.
 * GenerateDemandItemsTree walks each demand down the visible group-by columns in column order,
 * reusing or creating one group node per distinct value, and finally attaches the demand as a
 * leaf. TraverseTreeToAggregate then visits the tree bottom-up, filling each group node's
 * aggregates and merged effort distribution from its children. Because this state lives in fields,
 * each call overwrites the previous call's state.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Transactions;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using WebApi.Models;
    using WebApi.Models.ResourceScheduling;
    using WebApi.Models.Task;

    /// <summary>
    /// This class contains methods to group the data for demands grid.
    /// </summary>
    public class DemandViewGroupInfoExecuter : IDemandViewGroupInfoExecuter
    {
        private const string Ascending = "ASC";
        /// <summary>
        /// The tree-building and matching switches compare against a lowercased column DataType, so
        /// these type constants must stay lowercase to match.
        /// </summary>
        private const string BitType = "bit";
        private const string DateTimeType = "datetime";
        private const string Descending = "DESC";
        private const string NumericType = "numeric";
        private const string UniqueIdentifierType = "uniqueidentifier";

        /// <summary>
        /// Private readonly object to store/access connection provider.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// List of demandviewcolumnmodel which need to be considered to aggregate while grouping.
        /// </summary>
        private List<DemandViewColumnModel> _aggregateChildrenViewColumns;

        /// <summary>
        /// Type of view model being processed.
        /// </summary>
        private DemandViewModel _viewModel;

        /// <summary>
        /// Column names kept on leaf demands even when they are group-by or group-level columns,
        /// because RemoveGroupLevelAttributes skips any column whose name is in this list.
        /// </summary>
        private readonly List<string> _requiredColumns = new List<string>
                                                                              {
                                                                                  "Item_Committed",
                                                                                  "Item_LoadingMethod",
                                                                                  "Item_PlannedStart",
                                                                                  "Item_PlannedFinish",
                                                                                  "Item_PlannedHours",
                                                                                  "Item_ForecastFinish",
                                                                                  "Item_ForecastStart",
                                                                                  "Item_RemainingHours",
                                                                                  "Item_ActualFinish",
                                                                                  "Item_ActualHours",
                                                                                  "Item_ActualStart",
                                                                                  "Item_EstimatedHours"
                                                                              };

        /// <summary>
        /// Default value transalted.
        /// </summary>
        private string _defaultNoValue = "(No Value)";

        /// <summary>
        /// The provider is used only to open the connection for the translated "no value" lookup.
        /// </summary>
        public DemandViewGroupInfoExecuter(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Executes the generation of the group level information.
        /// </summary>
        /// <param name="executionContext">Execution Context.</param>
        /// <param name="viewModel">Starting viewModel</param>
        /// <param name="demandItems">flattend demand list by groupby</param>
        /// <param name="createAccess">Creat accesss result from office select</param>
        /// <returns>ResourceDemandModel of groupBy</returns>
        public ResourceDemandModel ExecuteGroupInfomation(IExecutionContext executionContext, DemandViewModel viewModel, IEnumerable<ResourceDemandModel> demandItems, IDictionary<Guid, byte> createAccess)
        {
            viewModel.ArgumentIsNotNull(nameof(viewModel));
            demandItems.ArgumentIsNotNull(nameof(demandItems));
            createAccess.ArgumentIsNotNull(nameof(createAccess));

            // With no columns or no demands there is nothing to group, so null is returned before
            // the label lookup or any field is set.
            if (!viewModel.Columns.Any() || !demandItems.Any())
            {
                return null;
            }

            // Get translated 'No Value' value.
            GetDefaultNoValueString(executionContext);

            // Set viewModel locally.
            _viewModel = viewModel;

            // Set the Aggregate list on local object
            _aggregateChildrenViewColumns = viewModel.Columns.Where(x => !x.IsHidden && !x.OperandCode.Equals(string.Empty, StringComparison.Ordinal)).OrderBy(x => x.Order).ToList();

            // The tree must be fully built before aggregation, because each group node's totals
            // are computed from children that must already be attached.
            var tree = GenerateDemandItemsTree(demandItems, createAccess);

            // Aggregation mutates the nodes in place, so the same root that was built is returned
            // with its totals filled in.
            TraverseTreeToAggregate(tree);

            return tree;
        }

        /// <summary>
        /// Utility to add or update key:value to attributes dictionary.
        /// </summary>
        /// <param name="model">Resource demand model to be operated on.</param>
        /// <param name="key">Key to be added/updated.</param>
        /// <param name="value">Value to be added/updated.</param>
        private void AddOrUpdateAttribute(ResourceDemandModel model, string key, object value)
        {
            // The indexer adds the key when absent and overwrites it when present, so repeated
            // aggregation of a node replaces old values.
            model.Attributes[key] = value;
        }

        /// <summary>
        /// Method to aggregate the children information.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        private void AggregateChildren(ResourceDemandModel node)
        {
            // Only visible columns with a non-empty operand reach this loop, in column order.
            foreach (var c in _aggregateChildrenViewColumns)
            {
                var key = GetColumnName(c);
                object valueHolder = null;

                // The operand is upper-cased, so "sum" and "SUM" both match; any other operand
                // leaves the node's attribute for that column untouched.
                switch (c.OperandCode.ToUpperInvariant())
                {
                    case "SUM":
                        valueHolder = AggregateChildrenSUM(node, c);
                        AddOrUpdateAttribute(node, key, valueHolder);
                        break;
                    case "MIN":
                        valueHolder = AggregateChildrenMIN(node, c);
                        // MIN feeds MaxValue for unparseable child values, so a sentinel result
                        // means no child had a usable value, and the attribute is then not written
                        // at all.
                        if (c.DataType.Equals(DateTimeType, StringComparison.OrdinalIgnoreCase))
                        {
                            if ((DateTime)valueHolder != DateTime.MaxValue && (DateTime)valueHolder != DateTime.MinValue)
                            {
                                AddOrUpdateAttribute(node, key, valueHolder);
                            }
                        }
                        else
                        {
                            // For non-date columns the MIN helper returns a boxed decimal, so this
                            // cast follows the DataType check above.
                            if ((decimal)valueHolder != decimal.MaxValue && (decimal)valueHolder != decimal.MinValue)
                            {
                                AddOrUpdateAttribute(node, key, valueHolder);
                            }
                        }

                        break;
                    case "MAX":
                        valueHolder = AggregateChildrenMAX(node, c);
                        // MAX feeds MinValue for unusable child values; as with MIN, a sentinel
                        // result leaves the attribute unset.
                        if (c.DataType.Equals(DateTimeType, StringComparison.OrdinalIgnoreCase))
                        {
                            if ((DateTime)valueHolder != DateTime.MaxValue && (DateTime)valueHolder != DateTime.MinValue)
                            {
                                AddOrUpdateAttribute(node, key, valueHolder);
                            }
                        }
                        else
                        {
                            if ((decimal)valueHolder != decimal.MaxValue && (decimal)valueHolder != decimal.MinValue)
                            {
                                AddOrUpdateAttribute(node, key, valueHolder);
                            }
                        }

                        break;
                    case "AVG":
                        // AVG also stores the running sum and count on the node, so a parent can
                        // combine exact totals rather than averaging averages.
                        valueHolder = AggregateChildrenAVG(node, c);
                        AddOrUpdateAttribute(node, key, valueHolder);
                        break;
                }
            }
        }

        /// <summary>
        /// Method to aggregate the child node AVG value on AVG column.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        /// <param name="column">Column being worked upon.</param>
        /// <returns>Node being aggregated.</returns>
        private object AggregateChildrenAVG(ResourceDemandModel node, DemandViewColumnModel column)
        {
            // Group nodes keep the AVG helpers under the column name plus "_Sum" and "_Count";
            // leaves have neither and contribute their own value.
            var key = GetColumnName(column);
            var keySum = key + "_Sum";
            var keyCount = key + "_Count";

            // Each child contributes its stored "_Sum" when it is a group node, otherwise its raw
            // value. Null, DBNull or a missing key counts as 0.
            var sum = node.Children.Select(x => x.Attributes.TryGetValue(keySum, out var xSum)
                ? xSum == null ? 0.00m : Convert.ToDecimal(xSum)
                : x.Attributes.TryGetValue(key, out var xOperand)
                    ? xOperand == null || xOperand == DBNull.Value ? 0.00m : Convert.ToDecimal(xOperand)
                    : 0.00m).Sum();

            // The count is taken from the same children, so sum and count always describe the same
            // set of leaves.
            var cnt = AggregateChildrenCNT(node, column);
            AddOrUpdateAttribute(node, keySum, sum);
            AddOrUpdateAttribute(node, keyCount, cnt);

            // Example: group A has leaves 2 and 4 (sum 6, count 2), group B has leaf 9 (sum 9,
            // count 1). The parent gets 15 / 3 = 5, not the mean of 3 and 9. A zero count returns
            // the sum to avoid dividing by zero.
            return cnt > 0 ? sum / cnt : sum;
        }

        /// <summary>
        /// Method to aggregate the child node count on count column.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        /// <param name="column">Column being worked upon.</param>
        /// <returns>Node being aggregated.</returns>
        private int AggregateChildrenCNT(ResourceDemandModel node, DemandViewColumnModel column)
        {
            var name = GetColumnName(column);
            var keyCount = name + "_Count";

            // A leaf counts 1, and a group child counts its stored "_Count" or, if none, its
            // number of children. Example: two group children with stored counts 3 and 2 give 5.
            return node.Children.Select(x => x.Children.Any() ? x.Attributes.TryGetValue(keyCount, out var value) ? Convert.ToInt32(value) : x.Children.Count() : 1).Sum();
        }

        /// <summary>
        /// Method to aggregate the child node max value on max column.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        /// <param name="column">Column being worked upon.</param>
        /// <returns>Node being aggregated.</returns>
        private object AggregateChildrenMAX(ResourceDemandModel node, DemandViewColumnModel column)
        {
            var key = GetColumnName(column);

            // Called only for nodes with children, so Max never sees an empty sequence.
            if (column.DataType.Equals(DateTimeType, StringComparison.OrdinalIgnoreCase))
            {
                // Each child's value is parsed from its string form; a missing, null or
                // unparseable value becomes DateTime.MinValue so it can never be the maximum.
                return node.Children.Select(x => DateTime.TryParse(x.Attributes.TryGetValue(key, out var val) ? val == null ? string.Empty : val.ToString() : string.Empty, out var result) ? result : DateTime.MinValue).Max();
            }

            // Decimal values follow the same path, with decimal.MinValue standing in for unusable
            // values.
            return node.Children.Select(x => decimal.TryParse(x.Attributes.TryGetValue(key, out var val) ? val == null ? string.Empty : val.ToString() : string.Empty, out var result) ? result : decimal.MinValue).Max();
        }

        /// <summary>
        /// Method to aggregate the child node min value on min column.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        /// <param name="column">Column being worked upon.</param>
        /// <returns>Node being aggregated.</returns>
        private object AggregateChildrenMIN(ResourceDemandModel node, DemandViewColumnModel column)
        {
            var key = GetColumnName(column);

            if (column.DataType.Equals(DateTimeType, StringComparison.OrdinalIgnoreCase))
            {
                // A missing, null or unparseable date becomes DateTime.MaxValue so it can never be
                // the minimum.
                return node.Children.Select(x => DateTime.TryParse(x.Attributes.TryGetValue(key, out var val) ? val == null ? string.Empty : val.ToString() : string.Empty, out var result) ? result : DateTime.MaxValue).Min();
            }

            // Decimal MIN uses decimal.MaxValue for unusable values; a group child whose own MIN
            // was left unset is treated the same way.
            return node.Children.Select(x => decimal.TryParse(x.Attributes.TryGetValue(key, out var val) ? val == null ? string.Empty : val.ToString() : string.Empty, out var result) ? result : decimal.MaxValue).Min();
        }

        /// <summary>
        /// Method to aggregate the child node sum value on sum column.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        /// <param name="column">Column being worked upon.</param>
        /// <returns>Node being aggregated.</returns>
        private decimal AggregateChildrenSUM(ResourceDemandModel node, DemandViewColumnModel column)
        {
            var key = GetColumnName(column);

            // Unparseable or missing values add 0. Example: children holding "2.5", null and no
            // key sum to 2.5; group children contribute their own already-computed sums.
            return node.Children.Select(x => decimal.TryParse(x.Attributes.TryGetValue(key, out var val) ? val == null ? string.Empty : val.ToString() : string.Empty, out var result) ? result : 0.00m).Sum();
        }

        /// <summary>
        /// Method to copy the group level attributes from the original item to group node.
        /// </summary>
        /// <param name="source">Source demand item.</param>
        /// <param name="target">Target group node demand item.</param>
        /// <param name="entityLevel">EntityLevel of groupby.</param>
        /// <param name="groupByColumn">Group by column.</param>
        /// <param name="order">Order of current groupby column.</param>
        private void CopyGroupLevelAttributes(ResourceDemandModel source, ResourceDemandModel target, string entityLevel, string groupByColumn, int order)
        {
            // Finds the nearest visible group-by column after this one, which bounds the
            // group-level columns that belong to this node.
            var nextGroupbyOrder = _viewModel.Columns.Where(c => !c.IsHidden && c.GroupBy && c.Order > order).OrderBy(c => c.Order).FirstOrDefault();
            // When this is the last group-by column, the bound is decimal.MaxValue, so every later
            // group-level column belongs here.
            var nextGroupbyOrderValue = nextGroupbyOrder != null ? nextGroupbyOrder.Order : decimal.MaxValue;

            // Example: group-by columns at orders 1 and 4 and group-level columns at 2 and 5. The
            // level-1 node takes its own column and column 2; the level-4 node takes its own
            // column and column 5.
            foreach (var column in _viewModel.Columns.Where(x => !x.IsHidden && (x.GroupBy && x.Order == order || x.DisplayOnGroupLevel && x.Order > order && x.Order < nextGroupbyOrderValue)).OrderBy(x => x.Order))
            {
                var dislplayName = GetColumnName(column);

                // Both kinds of column copy the same way, and only when the target lacks the key,
                // so the first demand that creates the node supplies its values.
                if (column.GroupBy)
                {
                    if (!target.Attributes.ContainsKey(dislplayName) && source.Attributes.TryGetValue(dislplayName, out var value))
                    {
                        target.Attributes[dislplayName] = value;
                    }
                }
                else
                {
                    if (!target.Attributes.ContainsKey(dislplayName) && source.Attributes.TryGetValue(dislplayName, out var value))
                    {
                        target.Attributes[dislplayName] = value;
                    }
                }
            }

            // Add all resource properties to attributes for SmartScheduling
            if (groupByColumn.Equals("Resource_Name", StringComparison.Ordinal))
            {
                // Every other "Resource_"-prefixed attribute is copied under a leading underscore,
                // e.g. "Resource_X" becomes "_Resource_X". The demand's own key is kept unchanged.
                source.Attributes.Where(x => !x.Key.Equals("Resource_Name", StringComparison.Ordinal) && x.Key.StartsWith("Resource_", StringComparison.Ordinal)).ToList().ForEach(a => target.Attributes["_" + a.Key] = a.Value);
            }
            }

        /// <summary>
        /// Method to generate the tree.
        /// </summary>
        /// <param name="demandItems">Demand Items.</param>
        /// <param name="createAccess">Create Access result from Office select.</param>
        /// <returns>Root node of the tree.</returns>
        private ResourceDemandModel GenerateDemandItemsTree(IEnumerable<ResourceDemandModel> demandItems, IDictionary<Guid, byte> createAccess)
        {
            // The root has Id 0 and no attributes; every first-level group node is one of its
            // children.
            var root = new ResourceDemandModel
            {
                Id = 0
            };

            // Visible group-by columns in ascending order give the tree's levels, one level per
            // column.
            var groupByList = _viewModel.Columns.Where(x => !x.IsHidden && x.GroupBy).OrderBy(x => x.Order).Select(c => new { ColumnName = GetColumnName(c), GroupOrder = c.Order, c.DataType, c.EntityLevel, c.AliasName }).ToList();
            // Group nodes get Ids from 100000 upward in creation order.
            var index = 100000;

            // Each demand starts at the root and descends one level per group-by column.
            foreach (var item in demandItems)
            {
                var parent = root;

                foreach (var group in groupByList)
                {
                    var key = group.ColumnName;
                    // Lowercased so the case labels of the switches below match.
                    var groupDataType = group.DataType.ToLower();

                    // A missing, null or empty value, or a Guid list whose first Id is Guid.Empty,
                    // is replaced by a typed default so that all such demands fall into one "no
                    // value" group.
                    if (!item.Attributes.ContainsKey(key) || item.Attributes[key] == null || string.IsNullOrEmpty(item.Attributes[key].ToString()) || (groupDataType.Equals(UniqueIdentifierType, StringComparison.OrdinalIgnoreCase) && ((List<IdentityModel<Guid>>)item.Attributes[key])[0].Id.Equals(Guid.Empty)))
                    {
                        SetAttributeDefaultValue(groupDataType, item, key);
                    }

                    // Reuses an existing sibling with the same value at this level; only a miss
                    // creates a new group node.
                    var node = GetChildNode(parent, key, groupDataType, item);
                    if (node == null)
                    {
                        // Create new Node for the group category.
                        node = new ResourceDemandModel
                        {
                            Id = index++
                        };

                        // Add groupby only attributes to groupnodes.
                        CopyGroupLevelAttributes(item, node, group.EntityLevel, key, group.GroupOrder);

                        // Assign value to Id and Name of Model.
                        switch (groupDataType)
                        {
                            // The group's display name and EntityId come from the first identity
                            // in the list.
                            case UniqueIdentifierType:
                                node.Attributes["Name"] = ((List<IdentityModel<Guid>>)item.Attributes[key])[0].Name;
                                node.EntityId = ((List<IdentityModel<Guid>>)item.Attributes[key])[0].Id;
                                break;
                            case DateTimeType:
                                // Parsed dates show as short date strings; the "no value" label
                                // fails to parse and shows as the label itself.
                                node.Attributes["Name"] = item.Attributes[key] != null ? DateTime.TryParse(item.Attributes[key].ToString(), out var value) ? value.ToShortDateString() : _defaultNoValue : _defaultNoValue;
                                break;
                            case NumericType:
                                // Reads the value from the new node, which
                                // CopyGroupLevelAttributes has just filled from the demand, so
                                // that call must come first. Example: 2.5 is shown as "2.500".
                                node.Attributes["Name"] = item.Attributes[key] != null ? decimal.TryParse(node.Attributes[key].ToString(), out var exactValue) ? exactValue.ToString("F3") : 0.00m.ToString("F3") : 0.00m.ToString("F3");
                                break;
                            default:
                                // Loading method values are lists of integer identities, so the
                                // name comes from the first entry.
                                if (group.AliasName.Equals("LoadingMethod", StringComparison.OrdinalIgnoreCase))
                                {
                                    node.Attributes["Name"] = (item.Attributes[key] != null && !string.IsNullOrEmpty(item.Attributes[key].ToString()) ? ((List<IdentityModel<int>>)item.Attributes[key])[0].Name : _defaultNoValue);
                                }
                                else
                                {
                                    // Other types use the value's string form; defaults set above
                                    // guarantee a non-null value here.
                                    node.Attributes["Name"] = item.Attributes[key].ToString();
                                }

                                break;
                        }

                        // Only identifier groups set EntityId, so only they can receive a
                        // create-access flag from the dictionary.
                        if (node.EntityId != null)
                        {
                            if (createAccess.TryGetValue(node.EntityId.Value, out var createAccessValue))
                            {
                                node.Attributes["createAccess"] = createAccessValue;
                            }
                        }

                        // Added only when newly created; reused nodes are already attached.
                        parent.Children.Add(node);
                    }

                    // Later group-by columns nest beneath this node.
                    parent = node;

                    // Resource information will not exist on unassigned demands.  Exit and add demand on last valid grouping.
                    if (key.Equals("Resource_Name", StringComparison.Ordinal) && string.IsNullOrEmpty(item.Attributes["ItemType"].ToString()))
                    {
                        // Stops descending here, so the remaining group-by columns get no nodes
                        // for this demand.
                        break;
                    }
                }

                // Ensure ItemType exists to prevent inaccurate grouping rolling up to last groupby entity
                if (!string.IsNullOrEmpty(item.Attributes["ItemType"].ToString()))
                {
                    // Group values are stripped only after the walk, because the walk above reads
                    // them from the demand to pick its nodes.
                    RemoveGroupLevelAttributes(item);
                    // The demand becomes a leaf under the deepest group node reached.
                    parent.Children.Add(item);
                }
            }

            // Returned without aggregates; TraverseTreeToAggregate fills them afterwards.
            return root;
        }

        /// <summary>
        /// Method to get the matching node will specified column and specifeid value.
        /// </summary>
        /// <param name="node">Node to search under.</param>
        /// <param name="key">Key to search for.</param>
        /// <param name="dataType">Default type of the key.</param>
        /// <param name="item">Type of ResourceDemandModel.</param>
        /// <returns>Matching node to add the demand under.</returns>
        private ResourceDemandModel GetChildNode(ResourceDemandModel node, string key, string dataType, ResourceDemandModel item)
        {
            // Each data type has its own equality rule; the first matching child wins.
            switch (dataType)
            {
                case UniqueIdentifierType:
                    {
                        // Matches on the first identity's Id, so every demand defaulted to
                        // Guid.Empty shares a single group.
                        return node.Children.FirstOrDefault(c => c.Attributes.ContainsKey(key) && ((List<IdentityModel<Guid>>)c.Attributes[key])[0].Id == ((List<IdentityModel<Guid>>)item.Attributes[key])[0].Id);
                    }

                case BitType:
                    {
                        // Missing bit values were defaulted to false, so they group with explicit
                        // false.
                        return node.Children.FirstOrDefault(c => c.Attributes.ContainsKey(key) && (bool)c.Attributes[key] == (bool)item.Attributes[key]);
                    }

                case DateTimeType:
                    {
                        // Matches when both values are null or both are the "no value" label
                        // (case-insensitive). Otherwise both must be non-null, neither the label,
                        // both parse as dates, and the dates be equal, so a dated demand never
                        // joins the no-value group.
                        return node.Children.FirstOrDefault(c => c.Attributes[key] != null || item.Attributes[key] != null ? !(_defaultNoValue.Equals(c.Attributes[key].ToString(), StringComparison.OrdinalIgnoreCase) && _defaultNoValue.Equals(item.Attributes[key].ToString(), StringComparison.OrdinalIgnoreCase)) ? c.Attributes[key] != null && item.Attributes[key] != null && !_defaultNoValue.Equals(c.Attributes[key].ToString(), StringComparison.OrdinalIgnoreCase) && !_defaultNoValue.Equals(item.Attributes[key].ToString(), StringComparison.OrdinalIgnoreCase) && DateTime.TryParse(c.Attributes[key].ToString(), out var cValue) && DateTime.TryParse(item.Attributes[key].ToString(), out var itemValue) && cValue.Equals(itemValue) : true : true);
                    }

                case NumericType:
                    {
                        // A missing or unparseable demand value compares as 0, the same as the
                        // 0.00m default, so missing and zero share a group.
                        var value = item.Attributes.ContainsKey(key) && decimal.TryParse(item.Attributes[key].ToString(), out var result) ? result : 0.00m;

                        return node.Children.FirstOrDefault(c => c.Attributes.ContainsKey(key) && Convert.ToDecimal(c.Attributes[key]) == value);
                    }

                default:
                    {
                        if (key.Equals("Item_LoadingMethod", StringComparison.OrdinalIgnoreCase))
                        {
                            // Two empty values match each other; otherwise both must be present
                            // with the same first identity Id, so the -1 default forms its own
                            // group.
                            return node.Children.FirstOrDefault(c => ((c.Attributes[key] == null || string.IsNullOrEmpty(c.Attributes[key].ToString())) && (item.Attributes[key] == null || string.IsNullOrEmpty(item.Attributes[key].ToString())) || (c.Attributes[key] != null && item.Attributes[key] != null && !string.IsNullOrEmpty(c.Attributes[key].ToString()) && !string.IsNullOrEmpty(item.Attributes[key].ToString()) && ((List<IdentityModel<int>>)c.Attributes[key])[0].Id == ((List<IdentityModel<int>>)item.Attributes[key])[0].Id)));
                        }
                        else
                        {
                            // Comparison is on string form, ignoring case, so "Open" and "open"
                            // share a node named after whichever demand created it.
                            return node.Children.FirstOrDefault(c => c.Attributes.ContainsKey(key) && c.Attributes[key].ToString().Equals(item.Attributes[key].ToString(), StringComparison.OrdinalIgnoreCase));
                        }
                    }
            }
        }

        /// <summary>
        /// Method to get the unique column name.
        /// </summary>
        /// <param name="column">Column to get name for.</param>
        /// <returns>Column name.</returns>
        private string GetColumnName(DemandViewColumnModel column)
        {
            // Example: EntityLevel "Item" and AliasName "PlannedHours" give "Item_PlannedHours". A
            // set, non-empty BillingOfficeId appends "_" plus its lowercase text, keeping
            // per-office columns apart.
            return !column.BillingOfficeId.HasValue || column.BillingOfficeId.Value.Equals(Guid.Empty) ? column.EntityLevel + "_" + column.AliasName : column.EntityLevel + "_" + column.AliasName + "_" + column.BillingOfficeId.ToString().ToLower();
        }

        /// <summary>
        /// Method to Get Translated Default Value from stored procedure.
        /// </summary>
        /// <param name="executionContext">Execution Context.</param>
        private void GetDefaultNoValueString(IExecutionContext executionContext)
        {
            // The company profile only chooses the third argument, 1 for "ITD" and 0 otherwise.
            var useITD = executionContext.CompanyProfile.Equals("ITD", StringComparison.OrdinalIgnoreCase);

            // The ambient transaction is suppressed, so this lookup runs outside any transaction
            // the caller has open.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
                using (var con = _connectionProvider.GetConnection())
                    {
                        // QuerySingle expects exactly one row; the language is passed as a
                        // parameter while the flag is inlined as a literal digit.
                        var result = Dapper.SqlMapper.QuerySingle<string>(
                            con,
                            $"SELECT [dbo].[F_GetStringLookUp](@Language, 61282, {(useITD ? '1' : '0')})",
                            new { Language = executionContext.Language });
                        // The label is wrapped in parentheses; this value is later used both for
                        // display names and for matching defaulted values.
                        _defaultNoValue = $"({result})";
                    }
        }

        /// <summary>
        /// Method to merge/Aggregate child effort distribution.
        /// </summary>
        /// <param name="node">Node being updated.</param>
        private void MergeChildrenEffortDistribution(ResourceDemandModel node)
        {
            // Concatenates every child's effort list; this runs only for nodes with children, so
            // Aggregate always has a first element.
            var arg = node.Children.Select(x => x.EffortDistributions).Aggregate((x, y) => x.Concat(y).ToList());

            if (arg.Any())
            {
                // Efforts on the same offset date are summed. Example: child A {d1: 2, d2: 3} and
                // child B {d1: 4} give {d1: 6, d2: 3}.
                node.EffortDistributions = arg.GroupBy(e => new
                                                     {
                                                         e.OffsetDate
                                                     }).Select(g => new EffortDistributionModel
                                                                        {
                                                                            OffsetDate = g.Key.OffsetDate,
                                                                            Effort = g.Sum(e => e.Effort)
                                                                        }).ToList();
            }
        }

        /// <summary>
        /// Method to remove the group values from the item model.
        /// </summary>
        /// <param name="model">Item to remove attributes from.</param>
        private void RemoveGroupLevelAttributes(ResourceDemandModel model)
        {
            // Covers visible group-by and group-level columns, except the required columns, which
            // stay on the leaf.
            foreach (var column in _viewModel.Columns.Where(x => !x.IsHidden && (x.GroupBy || x.DisplayOnGroupLevel) && !_requiredColumns.Any(y => y.Equals(GetColumnName(x), StringComparison.Ordinal))))
            {
                var key = GetColumnName(column);

                model.Attributes.Remove(key);

                // A competency skill value is dropped together with its competency so the leaf
                // does not keep half of the pair.
                if (string.Equals(key, "Resource_Competency", StringComparison.OrdinalIgnoreCase) && model.Attributes.ContainsKey("Resource_CompetencySkill"))
                {
                    model.Attributes.Remove("Resource_CompetencySkill");
                }
            }
        }

        /// <summary>
        /// Method to remove the group values from the item model.
        /// </summary>
        /// <param name="columnDataType">Data type of the Source column.</param>
        /// <param name="item">Item to remove attributes from.</param>
        /// <param name="key">Key to remove from the attributes.</param>
        private void SetAttributeDefaultValue(string columnDataType, ResourceDemandModel item, string key)
        {
            // Each default must be the same type that GetChildNode later casts or compares for
            // this data type.
            switch (columnDataType)
            {
                case UniqueIdentifierType:
                    {
                        // Guid.Empty marks the value as missing, and the label becomes the group's
                        // display name.
                        item.Attributes[key] = new List<IdentityModel<Guid>> { new IdentityModel<Guid> { Id = Guid.Empty, Name = _defaultNoValue } };
                        break;
                    }

                case BitType:
                    {
                        // A missing bit is treated as false.
                        item.Attributes[key] = false;
                        break;
                    }

                case DateTimeType:
                    {
                        // Dates store the label string, which GetChildNode's date rule matches
                        // only against other labels.
                        item.Attributes[key] = _defaultNoValue;
                        break;
                    }

                case NumericType:
                    {
                        // A missing number becomes zero.
                        item.Attributes[key] = 0.00m;
                        break;
                    }

                default:
                    {
                        if (key.Equals("Item_LoadingMethod", StringComparison.OrdinalIgnoreCase))
                        {
                            // Id -1 gives missing loading methods their own identity, distinct
                            // from any real method.
                            item.Attributes[key] = new List<IdentityModel<int>> { new IdentityModel<int> { Id = -1, Name = _defaultNoValue } };
                        }
                        else
                        {
                            // Other types store the label, so their group is named "(No Value)" or
                            // its translation.
                            item.Attributes[key] = _defaultNoValue;
                        }

                        break;
                    }
            }
        }

        /// <summary>
        /// Method to aggregate the tree.
        /// </summary>
        /// <param name="node">Node being aggregated.</param>
        private void TraverseTreeToAggregate(ResourceDemandModel node)
        {
            // Leaves are skipped; children are visited first so their totals exist before the
            // parent reads them.
            if (node.Children.Any())
            {
                foreach (var child in node.Children)
                {
                    TraverseTreeToAggregate(child);
                }

                // Aggregate columns are computed from the children's values, which by now include
                // each group child's own totals.
                AggregateChildren(node);

                // Effort is merged after the children have merged theirs, so each node holds the
                // total of all leaves below it.
                MergeChildrenEffortDistribution(node);
                }
        }
    }
}
