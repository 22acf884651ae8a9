#region

using System;
using System.Linq;

#endregion

namespace Albezo.WebApi
{
    /// <summary>
    /// Helpers for turning member names into camel case, one dot-separated segment at a time.
    /// </summary>
    internal static class StringUtils
    {
        private const string FieldDelimiter = ".";

        /// <summary>
        /// Null or empty input is returned unchanged. Otherwise each segment between dots is
        /// converted on its own, so "Order.ItemId" becomes "order.itemId". Empty segments from ".."
        /// or from a leading or trailing dot stay empty.
        /// </summary>
        public static string ToCamelCase(this string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }

            return string.Join(FieldDelimiter, value.Split(new[] {FieldDelimiter}, StringSplitOptions.None).Select(ConvertCamelCase));
        }

        /// <summary>
        /// Lowercases the leading run of capitals. When that run is followed by a lowercase letter,
        /// its last capital is kept, because it starts the next word. Examples: "Name" gives
        /// "name", "ID" gives "id", and "FOOBar" gives "fooBar".
        /// </summary>
        private static string ConvertCamelCase(string value)
        {
            // A segment that does not start with an uppercase letter is returned as is, so
            // "itemId" and "1Abc" are not touched.
            if (string.IsNullOrEmpty(value) || !char.IsUpper(value[0]))
            {
                return value;
            }

            var array = value.ToCharArray();
            for (var i = 0; i < array.Length; i++)
            {
                // If the second character is not uppercase, only the first letter is lowered. This
                // is the ordinary "Name" to "name" case.
                if (i == 1 && !char.IsUpper(array[i]))
                {
                    break;
                }

                var hasNext = i + 1 < array.Length;
                // The capital at i is left as is when the character after it is not uppercase and
                // not a separator, as with the 'B' in "FOOBar".
                if (i > 0 && hasNext && !char.IsUpper(array[i + 1]))
                {
                    // if the next character is a space, which is not considered uppercase 
                    // (otherwise we wouldn't be here...)
                    // we want to ensure that the following:
                    // 'FOO bar' is rewritten as 'foo bar', and not as 'foO bar'
                    // The code was written in such a way that the first word in uppercase
                    // ends when if finds an uppercase letter followed by a lowercase letter.
                    // now a ' ' (space, (char)32) is considered not upper
                    // but in that case we still want our current character to become lowercase
                    if (!char.IsSeparator(array[i + 1]))
                    {
                        break;
                    }

                    array[i] = char.ToLowerInvariant(array[i]);
                    break;
                }

                array[i] = char.ToLowerInvariant(array[i]);
            }

            return new string(array);
        }
    }
}
