// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: DataMapper.Map, which copies
// the public properties of one object to the like-named writable properties of another
// (converting SmartDate, nullable and enum values), skipping the names in the ignore list and the
// properties the target lacks.
using System;
using System.Linq;
using System.Reflection;

namespace Csla.Data
{
    public static class DataMapper
    {
        public static void Map(object source, object target, params string[] ignoreList)
        {
            Map(source, target, false, ignoreList);
        }

        /// <summary>
        /// Copies the properties; with suppressExceptions a property that fails to copy is skipped.
        /// </summary>
        public static void Map(object source, object target, bool suppressExceptions, params string[] ignoreList)
        {
            if (source == null)
                throw new ArgumentNullException("source");
            if (target == null)
                throw new ArgumentNullException("target");
            var ignore = ignoreList ?? new string[0];
            var targetType = target.GetType();
            foreach (var property in source.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (!property.CanRead || property.GetIndexParameters().Length > 0 || ignore.Contains(property.Name))
                    continue;
                var targetProperty = targetType.GetProperty(property.Name, BindingFlags.Public | BindingFlags.Instance);
                if (targetProperty == null || !targetProperty.CanWrite || targetProperty.GetSetMethod() == null || targetProperty.GetIndexParameters().Length > 0)
                    continue;
                try
                {
                    var value = property.GetValue(source, null);
                    targetProperty.SetValue(target, Utilities.CoerceValue(targetProperty.PropertyType, value), null);
                }
                catch (Exception ex)
                {
                    if (!suppressExceptions)
                        throw new ArgumentException(string.Format("Property copy failed ({0})", property.Name), ex);
                }
            }
        }
    }
}
