using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Text;
using System.Web;
using System.Xml.Linq;

namespace Albezo.CommonServices
{
    /// <summary>
    /// Helpers that read and rewrite the query part of a Uri.
    /// </summary>
    public static class HttpExtensions
    {
        /// <summary>Adds a new name-value pair to the query of the Uri and encodes it if need be. If the name-value 
        /// pair already exists, it is added again as a duplicate.</summary>
        /// <param name="uri">The Uri.</param>
        /// <param name="name">The name of the query parameter.</param>
        /// <param name="value">The value to be associated with the parameter.</param>
        /// <returns>The Uri with the modified query/param separation, encoded as needed.</returns>
        public static Uri AddQuery(this Uri uri, string name, string value)
        {
            var uriBuilder = new UriBuilder(uri);
            // ParseQueryString decodes names and values, so each one is encoded again when the
            // query is rebuilt below.
            var queryParams = HttpUtility.ParseQueryString(uri.Query);

            queryParams.Add(name, value);

            if (queryParams.Count == 0)
            {
                uriBuilder.Query = string.Empty;
            }
            else
            {
                var queryBuilder = new StringBuilder();

                for (var i = 0; i < queryParams.Count; i++)
                {
                    var queryParamName = queryParams.GetKey(i);
                    queryParamName = HttpUtility.UrlEncode(queryParamName);
                    // A bare segment with no '=' (for example "?flag") parses under a null key and
                    // is written back without "name=".
                    var param = queryParamName != null ? queryParamName + "=" : string.Empty;
                    var values = queryParams.GetValues(i);

                    if (queryBuilder.Length > 0)
                        queryBuilder.Append('&');

                    if (values == null || values.Length == 0)
                    {
                        queryBuilder.Append(param);
                    }
                    else if (values.Length == 1)
                    {
                        queryBuilder.Append(param);
                        queryBuilder.Append(HttpUtility.UrlEncode(values[0]));
                    }
                    else
                    { //Duplicate params necessary
                        // Repeated names are written as separate pairs. For example, adding a=2 to
                        // "?a=1" gives "?a=1&a=2".
                        for (var j = 0; j < values.Length; j++)
                        {
                            if (j > 0)
                                queryBuilder.Append('&');

                            queryBuilder.Append(param);
                            queryBuilder.Append(HttpUtility.UrlEncode(values[j]));
                        }
                    }
                }

                uriBuilder.Query = queryBuilder.ToString();
            }

            return uriBuilder.Uri;
        }

        /// <summary>
        /// Adds a new name-value pair to the query of the Uri and encodes it if need be. If the name-value 
        /// pair already exists in the query, add the new value using the specified seperator and replace the original value 
        /// with the modified value
        /// </summary>
        /// <param name="uri">The Uri.</param>
        /// <param name="key">The name of the query parameter to be updated.</param>
        /// <param name="value">The value to be associated with the parameter.</param>
        /// <param name="valueSeparator">The separator to separate the 2 values, if 2 values are needed</param>
        /// <returns>The Uri with the modified query/param separation, encoded as needed.</returns>
        public static Uri UpdateQueryString(this Uri uri, string key, string value, string valueSeparator = "")
        {
            // Reading the current value throws ArgumentException for a null uri or a blank key.
            var prevValue = uri.GetSafeValueFromQueryString<string>(key);
            var uriBuilder = new UriBuilder(uri);

            // When the key is absent or empty, key and value are appended exactly as given. They
            // are not encoded on this path.
            if (string.IsNullOrEmpty(prevValue))
            {
                var newKeyValue = key + "=" + value;
                if (!string.IsNullOrEmpty(uriBuilder.Query))
                {
                    uriBuilder.Query = uriBuilder.Query.TrimStart('?') + "&" + newKeyValue;
                }
                else
                {
                    uriBuilder.Query = newKeyValue;
                }
            }
            else
            {
                var queryParams = HttpUtility.ParseQueryString(uriBuilder.Query);
                // Joins the old and new values. For example, ids=1 with value "2" and separator
                // "," becomes ids=1,2.
                queryParams[key] = prevValue + valueSeparator + value;
                // The collection from ParseQueryString URL-encodes its pairs when turned into a
                // string.
                uriBuilder.Query = queryParams.ToString();
            }

            return uriBuilder.Uri;
        }

        /// <summary>
        /// Parses uri and tries to find &param1=value1&param2=value2 from the uri. Returns the value in the type specified by T
        /// </summary>
        /// <typeparam name="T">The type to convert the value to.</typeparam>
        /// <param name="uri">The Uri.</param>
        /// <param name="paramName">The name of the query parameter.</param>
        /// <returns>Value for the param in the specified type if it exists.</returns>
        public static T GetSafeValueFromQueryString<T>(this Uri uri, string paramName)
        {
            if (uri == null || string.IsNullOrWhiteSpace(paramName))
            {
                throw new ArgumentException("Either Uri or paramName or both are not valid");
            }

            var queryParams = HttpUtility.ParseQueryString(uri.Query);
            return GetSafeValue<T>(queryParams, paramName);
        }

        private static T GetSafeValue<T>(NameValueCollection nameValueCollection, string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("key");
            }

            var rawValue = nameValueCollection[key];
            if (rawValue == null)
            {
                // An absent key returns default(T): null for reference types, 0 for int.
                return default(T);
            }

            try
            {
                // Some types, like XElement, cannot be converted simply using the TypeConverter API.  If
                // type T is XElement, we can parse and return before we try to get a TypeConverter for type T.
                if (typeof(T) == typeof(XElement))
                {
                    // The raw value is parsed as XML. Malformed XML throws.
                    return (T)(object)XElement.Parse(rawValue);
                }

                var converter = TypeDescriptor.GetConverter(typeof(T));
                if (!converter.CanConvertFrom(typeof(string)))
                {
                    throw new ArgumentException(string.Format("Unable to convert from: '{0}' to '{1}'", rawValue, typeof(T)));
                }

                // Throws for text the converter rejects, for example "abc" requested as int.
                return (T)converter.ConvertFrom(rawValue);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
