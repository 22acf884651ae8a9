using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.BusinessServices.Repositories
{
    /// <summary>
    /// Provides extension methods for performing entity repository filter operations.
    /// </summary>
    public static class EntityFilterExtensions
    {
        #region Constants

        /// <summary>
        /// Values of at least this many characters get a leading wildcard and match anywhere;
        /// shorter ones match only as a prefix, e.g. "ab" gives "ab%" but "abc" gives "%abc%".
        /// </summary>
        private const int MinLengthContains = 3;

        #endregion

        #region Methods

        /// <summary>
        /// Gets an IN clause parameter value.
        /// </summary>
        /// <typeparam name="T">The value type parameter.</typeparam>
        /// <param name="dictionary">The filter dictionary.</param>
        /// <param name="key">The key.</param>
        /// <returns>Value as a list.</returns>
        internal static IList<T> GetInClauseParameterValue<T>(this IDictionary<string, object> dictionary, string key)
        {
            // Arg check
            if (dictionary == null)
            {
                throw new ArgumentNullException(nameof(dictionary));
            }

            // Only an array of exactly T counts as a list; a List<T>, a single value or a missing
            // key all give null, which callers treat as no filter.
            if (key == null)
            {
                throw new ArgumentNullException(nameof(key));
            }

            // Get value from dictionary
            dictionary.TryGetValue(key, out var entry);

            // Filter to IN clause parameter
            return entry is T[] array
                       ? array
                       : null;
        }

        /// <summary>
        /// Gets a LIKE clause parameter value.
        /// </summary>
        /// <param name="dictionary">The filter dictionary.</param>
        /// <param name="key">The key.</param>
        /// <returns>Value as a string.</returns>
        public static string GetLikeClauseParameterValue(this IDictionary<string, object> dictionary, string key)
        {
            // Arg check
            if (dictionary == null)
            {
                throw new ArgumentNullException(nameof(dictionary));
            }

            // A non-string value or a missing key gives null rather than a pattern.
            if (key == null)
            {
                throw new ArgumentNullException(nameof(key));
            }

            // Get value from dictionary
            dictionary.TryGetValue(key, out var entry);

            // Filter to 'Auto LIKE' parameter (tuneable. See MinLengthContains field).
            return entry is string text
                       ? (text.Length >= MinLengthContains ? "%" : string.Empty) + LikeEscape(text) + "%"
                       : null;
        }

        /// <summary>
        /// Escapes a text value to use in a LIKE clause.
        /// See: http://support.microsoft.com/kb/243794 and http://support.microsoft.com/kb/239530
        /// </summary>
        /// <param name="like">The like value.</param>
        /// <returns>The escaped text.</returns>
        private static string LikeEscape(string like)
        {
            // Arg assurance
            if (string.IsNullOrWhiteSpace(like))
            {
                // Null, empty and whitespace-only text come back unchanged, so an empty filter
                // becomes "%" and matches everything.
                return like;
            }

            // The escape character itself is doubled first so the pipes added by the later
            // replacements are not escaped again; the query must declare ESCAPE '|' for these to
            // be read literally.
            return like.Replace("|", "||")
                .Replace("%", "|%")
                .Replace("_", "|_")
                .Replace("[", "|[")
                .Replace("]", "|]")
                .Replace("^", "|^");
        }
        #endregion
    }
}
