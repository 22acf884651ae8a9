// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: ObjectAdapter.Fill, which
// turns an object, a list of objects or a list of plain values into a DataTable of a DataSet: one
// column per public property, in declaration order (one "Value" column for plain values), one
// row per object. Nullable values go in as DBNull when empty; SmartDate values as their text.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Reflection;

namespace Csla.Data
{
    public class ObjectAdapter
    {
        private const string DefaultTableName = "Table";

        public void Fill(DataSet ds, object source)
        {
            // Without a table name, this stub always fills a table named "Table". CSLA's
            // ObjectAdapter names the table after the source object's type name instead.
            Fill(ds, DefaultTableName, source);
        }

        public void Fill(DataSet ds, string tableName, object source)
        {
            var table = ds.Tables[tableName];
            if (table == null)
            {
                table = new DataTable(tableName);
                ds.Tables.Add(table);
            }
            Fill(table, source);
        }

        public void Fill(DataTable dt, object source)
        {
            if (source == null)
                throw new ArgumentNullException("source");
            var items = GetItems(source);
            var itemType = GetItemType(source, items);
            var properties = IsPlainValue(itemType) ? null : GetProperties(itemType);
            if (properties == null)
            {
                if (!dt.Columns.Contains("Value"))
                    dt.Columns.Add("Value", ColumnType(itemType));
            }
            else
            {
                foreach (var property in properties)
                {
                    if (!dt.Columns.Contains(property.Name))
                        dt.Columns.Add(property.Name, ColumnType(property.PropertyType));
                }
            }
            foreach (var item in items)
            {
                var row = dt.NewRow();
                if (properties == null)
                    row["Value"] = ColumnValue(item);
                else
                {
                    foreach (var property in properties)
                        row[property.Name] = ColumnValue(item == null ? null : property.GetValue(item, null));
                }
                dt.Rows.Add(row);
            }
        }

        private static List<object> GetItems(object source)
        {
            var listSource = source as IListSource;
            if (listSource != null)
                source = listSource.GetList();
            var enumerable = source as IEnumerable;
            if (enumerable != null && !(source is string))
                return enumerable.Cast<object>().ToList();
            return new List<object> { source };
        }

        private static Type GetItemType(object source, List<object> items)
        {
            if (source is IEnumerable && !(source is string))
            {
                var enumerable = source.GetType().GetInterfaces().Concat(new[] { source.GetType() })
                    .FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEnumerable<>));
                if (enumerable != null && enumerable.GetGenericArguments()[0] != typeof(object))
                    return enumerable.GetGenericArguments()[0];
                var first = items.FirstOrDefault(i => i != null);
                return first == null ? typeof(object) : first.GetType();
            }
            return source.GetType();
        }

        private static bool IsPlainValue(Type type)
        {
            var t = Utilities.GetPropertyType(type);
            return t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime) ||
                   t == typeof(Guid) || t == typeof(SmartDate) || t == typeof(object);
        }

        /// <summary>The readable public properties, those of the type itself first, in declaration order.</summary>
        private static List<PropertyInfo> GetProperties(Type type)
        {
            var result = new List<PropertyInfo>();
            for (var t = type; t != null && t != typeof(object); t = t.BaseType)
            {
                var declared = t.GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly)
                    .Where(p => p.CanRead && p.GetIndexParameters().Length == 0 && p.GetGetMethod() != null)
                    .OrderBy(p => p.MetadataToken);
                foreach (var property in declared)
                {
                    if (!result.Any(p => p.Name == property.Name))
                        result.Add(property);
                }
            }
            return result;
        }

        private static Type ColumnType(Type propertyType)
        {
            var type = Utilities.GetPropertyType(propertyType);
            return type == typeof(SmartDate) ? typeof(string) : type;
        }

        private static object ColumnValue(object value)
        {
            if (value == null)
                return DBNull.Value;
            if (value is SmartDate)
                return ((SmartDate)value).Text;
            return value;
        }
    }
}
