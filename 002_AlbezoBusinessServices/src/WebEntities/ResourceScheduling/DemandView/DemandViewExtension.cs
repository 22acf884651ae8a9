/*
 * Sorts resource demand rows in memory by the visible columns of a demand view. Sort picks the
 * columns that carry an ASC or DESC direction, ranks them by Order, and chains OrderBy/ThenBy
 * calls over an in-memory queryable. Each sort key is built by GetAttributeValueExpression, which
 * reads the row's Attributes dictionary and turns the raw value into a comparable value for the
 * column's data type. Missing or null values get a type-specific default from
 * GetAttributeDefaultValue. List-valued attributes become one string through
 * getMultiValueColumnValues.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Albezo.WebApi.Models;
    using Albezo.WebApi.Models.ResourceScheduling;

    /// <summary>
    /// DemandViewExtension for the IEnumerable object
    /// </summary>
    public static class DemandViewExtension
    {
        /// <summary>
        /// The ascending
        /// </summary>
        private const string Ascending = "ASC";

        /// <summary>
        /// The bit value type
        /// </summary>
        private const string BitType = "bit";

        /// <summary>
        /// The date time type
        /// </summary>
        private const string DateTimeType = "datetime";

        /// <summary>
        /// The Descending
        /// </summary>
        private const string Descending = "DESC";

        /// <summary>
        /// The numeric type
        /// </summary>
        private const string NumericType = "numeric";

        /// <summary>
        /// The unique identifier type
        /// </summary>
        private const string UniqueIdentifierType = "uniqueidentifier";

        /// <summary>
        /// Sort the IEnumerable object
        /// </summary>
        /// <param name="entities">data source</param>
        /// <param name="columns">all columns</param>
        /// <returns>sorted result</returns>
        public static IEnumerable<ResourceDemandModel> Sort(this IEnumerable<ResourceDemandModel> entities, IEnumerable<DemandViewColumnModel> columns)
        {
            // With no columns or no rows there is nothing to order, so the input comes back as is,
            // without being copied into a list.
            if (columns == null || !columns.Any() || !entities.Any())
            {
                return entities;
            }

            var entitiesQueryable = entities.AsQueryable();
            // An AsQueryable result over an enumerable can be cast to an ordered queryable. If no
            // column qualifies below, this unsorted queryable is what gets materialized.
            IOrderedQueryable<ResourceDemandModel> queryable = (IOrderedQueryable<ResourceDemandModel>)entitiesQueryable;
            var isFirst = true;
            // Direction matching ignores case, so "asc" and "Desc" also count. Hidden columns
            // never affect the order.
            var sortingColumns = columns.Where(c => !c.IsHidden && c.OrderBy != null && (c.OrderBy.Equals(Ascending, StringComparison.OrdinalIgnoreCase) ||
            c.OrderBy.Equals(Descending, StringComparison.OrdinalIgnoreCase))).OrderBy(c => c.Order);
            foreach (var column in sortingColumns)
            {
                var attributeValueExpression = GetAttributeValueExpression(column);
                // The first column starts a fresh ordering from the base queryable. Every later
                // column refines it with ThenBy or ThenByDescending, so earlier Order values take
                // priority.
                queryable = isFirst ?
                    column.OrderBy.Equals(Ascending, StringComparison.OrdinalIgnoreCase) ?
                    entitiesQueryable.OrderBy(attributeValueExpression) :
                    entitiesQueryable.OrderByDescending(attributeValueExpression) :
                    column.OrderBy.Equals(Ascending, StringComparison.OrdinalIgnoreCase) ?
                    queryable.ThenBy(attributeValueExpression) :
                    queryable.ThenByDescending(attributeValueExpression);
                isFirst = false;
            }

            // ToList runs the chained ordering once and hands callers a finished list.
            return queryable.ToList();
        }

        /// <summary>
        /// Gets the attribute default value
        /// </summary>
        /// <param name="column">definition column</param>
        /// <returns>default value for the attrubute</returns>
        private static object GetAttributeDefaultValue(DemandViewColumnModel column)
        {
            // These defaults match the types the key selector returns, so boxed keys in one column
            // stay comparable. The minimum date and decimal make missing values sort first in
            // ascending order.
            switch (column.DataType.ToLowerInvariant())
            {
                // Unique-identifier columns yield joined name strings, so an empty string is their
                // default.
                case UniqueIdentifierType:
                    return string.Empty;
                case BitType:
                    return false;
                case DateTimeType:
                    return DateTime.MinValue;
                case NumericType:
                    return decimal.MinValue;
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Gets the attribute value expression
        /// </summary>
        /// <param name="column">definition</param>
        /// <returns>value of the attribute</returns>
        private static System.Linq.Expressions.Expression<Func<ResourceDemandModel, object>> GetAttributeValueExpression(DemandViewColumnModel column)
        {
            var func = new Func<ResourceDemandModel, object>(e =>
            {
                // For example, EntityLevel "Item" and AliasName "LoadingMethod" give the key
                // "Item_LoadingMethod".
                var attributeName = $"{column.EntityLevel}_{column.AliasName}";
                var dataType = column.DataType.ToLowerInvariant();
                if (!e.Attributes.ContainsKey(attributeName) || e.Attributes[attributeName] == null)
                {
                    return GetAttributeDefaultValue(column);
                }

                switch (dataType)
                {
                    case UniqueIdentifierType:
                        return getMultiValueColumnValues((List<IdentityModel<Guid>>)e.Attributes[attributeName]);
                    case BitType:
                        // A value that does not parse as a boolean sorts as false.
                        return bool.TryParse(e.Attributes[attributeName].ToString(), out var boolVar) && boolVar;
                    case DateTimeType:
                        // An unparsable date falls back to the same minimum as a missing one.
                        return DateTime.TryParse(e.Attributes[attributeName].ToString(), out var datetimeVar) ? datetimeVar : DateTime.MinValue;
                    case NumericType:
                        return decimal.TryParse(e.Attributes[attributeName].ToString(), out var decimalVar) ? decimalVar : decimal.MinValue;
                    default:
                        // The Item_LoadingMethod attribute holds a list of int identity models,
                        // which are joined into their names. Any other column sorts by its text.
                        return attributeName.Equals("Item_LoadingMethod", StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(e.Attributes[attributeName].ToString()) ?
                            getMultiValueColumnValues((List<IdentityModel<int>>)e.Attributes[attributeName]) :
                            e.Attributes[attributeName].ToString();
                }
            });
            var parameter = System.Linq.Expressions.Expression.Parameter(typeof(ResourceDemandModel), "e");
            // The delegate is wrapped as an invoked constant so the Queryable ordering methods
            // accept it. It still runs in memory for each row.
            return System.Linq.Expressions.Expression.Lambda<Func<ResourceDemandModel, object>>(System.Linq.Expressions.Expression.Invoke(System.Linq.Expressions.Expression.Constant(func), parameter), new System.Linq.Expressions.ParameterExpression[] { parameter });
        }

        /// <summary>
        /// convert a multi value column to its name
        /// </summary>
        /// <typeparam name="T">type of extended field ID</typeparam>
        /// <param name="list">a list of identity models</param>
        /// <returns>string of column values</returns>
        private static string getMultiValueColumnValues<T>(IList<IdentityModel<T>> list)
        {
            // A null or empty list gives an empty string, the same as the unique-identifier
            // default.
            if (list == null || !list.Any())
            {
                return string.Empty;
            }

            var sb = new System.Text.StringBuilder(200);
            foreach (var item in list)
            {
                // Names are appended with no separator, so "Alpha" and "Beta" sort as "AlphaBeta".
                _ = sb.Append(item.Name);
            }

            return sb.ToString();
        }
    }
}
