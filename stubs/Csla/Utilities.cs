// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: Utilities.GetPropertyType,
// and the value conversion the field manager, DataMapper and SerializationInfo use (nullable
// types, SmartDate to and from DateTime and text, enums, Guid text, DBNull).
using System;
using System.Globalization;

namespace Csla
{
    public static class Utilities
    {
        /// <summary>The type itself, or T for Nullable&lt;T&gt;.</summary>
        public static Type GetPropertyType(Type propertyType)
        {
            return Nullable.GetUnderlyingType(propertyType) ?? propertyType;
        }

        /// <summary>Converts a value to the desired type.</summary>
        internal static object CoerceValue(Type desiredType, object value)
        {
            if (value == null || value is DBNull)
                return desiredType.IsValueType && Nullable.GetUnderlyingType(desiredType) == null ? Activator.CreateInstance(desiredType) : null;
            if (desiredType.IsInstanceOfType(value))
                return value;
            var type = GetPropertyType(desiredType);
            if (type.IsInstanceOfType(value))
                return value;
            if (value is SmartDate)
            {
                var date = (SmartDate)value;
                if (type == typeof(DateTime))
                    return Nullable.GetUnderlyingType(desiredType) != null && date.IsEmpty ? null : (object)date.Date;
                if (type == typeof(string))
                    return date.Text;
            }
            if (type == typeof(SmartDate))
            {
                if (value is DateTime)
                    return new SmartDate((DateTime)value);
                if (value is DateTimeOffset)
                    return new SmartDate((DateTimeOffset)value);
                return new SmartDate(value.ToString());
            }
            if (type.IsEnum)
            {
                var text = value as string;
                return text != null ? Enum.Parse(type, text) : Enum.ToObject(type, value);
            }
            if (type == typeof(Guid))
            {
                var text = value as string;
                if (text != null)
                    return text.Length == 0 && Nullable.GetUnderlyingType(desiredType) != null ? null : (object)new Guid(text);
            }
            var textValue = value as string;
            if (textValue != null && textValue.Length == 0 && type.IsValueType)
                return Nullable.GetUnderlyingType(desiredType) != null ? null : Activator.CreateInstance(type);
            return Convert.ChangeType(value, type, CultureInfo.CurrentCulture);
        }
    }
}
