using System;
using System.Collections.Generic;
using System.Reflection;

namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// Maps a dynamic row (as Dapper reads one: an IDictionary of column names and values) onto a new object: each
    /// column sets the writable property of its name (any case); a column named A_B sets property B of property A, which
    /// is created when still null. Null values and columns without a property are left out.
    /// </summary>
    public static class AutoMapper
    {
        public static T MapDynamic<T>(object row)
        {
            var target = Activator.CreateInstance<T>();
            if (row is IDictionary<string, object> columns)
            {
                foreach (var column in columns)
                {
                    SetValue(target, column.Key, column.Value);
                }
            }

            return target;
        }

        private static void SetValue(object target, string name, object value)
        {
            if (value == null || value is DBNull)
            {
                return;
            }

            var property = FindProperty(target.GetType(), name);
            if (property != null && property.CanWrite)
            {
                property.SetValue(target, ConvertValue(value, property.PropertyType));
                return;
            }

            var separator = name.IndexOf('_');
            if (separator <= 0)
            {
                return;
            }

            var parent = FindProperty(target.GetType(), name.Substring(0, separator));
            if (parent == null || !parent.CanRead)
            {
                return;
            }

            var child = parent.GetValue(target);
            if (child == null)
            {
                if (!parent.CanWrite)
                {
                    return;
                }

                child = Activator.CreateInstance(parent.PropertyType);
                parent.SetValue(target, child);
            }

            SetValue(child, name.Substring(separator + 1), value);
        }

        private static PropertyInfo FindProperty(Type type, string name)
        {
            return type.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
        }

        private static object ConvertValue(object value, Type type)
        {
            var targetType = Nullable.GetUnderlyingType(type) ?? type;
            if (targetType.IsInstanceOfType(value))
            {
                return value;
            }

            if (targetType.IsEnum)
            {
                return value is string text ? Enum.Parse(targetType, text, true) : Enum.ToObject(targetType, value);
            }

            if (targetType == typeof(Guid))
            {
                return value is byte[] bytes ? new Guid(bytes) : Guid.Parse(value.ToString());
            }

            return Convert.ChangeType(value, targetType, System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
