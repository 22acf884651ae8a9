/*
 * Typed lookup in a dictionary of string keys and object values.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;
    using System.Collections.Generic;

    public static class DictionaryExtension
    {
        public static T Get<T>(this IDictionary<string, object> dictionary, string key)
        {
            if (dictionary == null)
            {
                throw new ArgumentNullException("dictionary");
            }

            if (key == null)
            {
                throw new ArgumentNullException("key");
            }

            object value;
            // A missing key leaves value null, so the result is null for reference types, while
            // the cast throws for non-nullable value types; a stored value of another type throws
            // InvalidCastException.
            dictionary.TryGetValue(key, out value);
            return (T)value;
        }
    }
}
