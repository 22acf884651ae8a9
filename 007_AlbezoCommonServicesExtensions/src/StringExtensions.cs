/*
 * String helpers: argument guards that throw ArgumentException or its subclasses, thin wrappers
 * over Utility's HTML, JavaScript, device and event-log routines, JSON reading that mirrors the
 * two serializers in GenericExtensions, and conversions to Guid and MemoryStream.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Runtime.Serialization.Json;
    using System.Text;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Serialization;

    public static class StringExtensions
    {
        public static void ArgumentIsNotNullOrEmpty(this string arg, string argName = "")
        {
            if (!string.IsNullOrEmpty(arg))
            {
                return;
            }

            throw new ArgumentException("Parameter cannot be null or empty.", argName);
        }

        public static void ArgumentIsNotNullOrWhiteSpace(this string arg, string argName = "")
        {
            // Only null, empty or all-whitespace strings fail; inner spaces, as in "a b", pass.
            if (!string.IsNullOrWhiteSpace(arg))
            {
                return;
            }

            throw new ArgumentException("Parameter cannot be null or contain whitespace.", argName);
        }

        public static void ArgumentIsValidPath(this string arg, string argName = "")
        {
            if (string.IsNullOrEmpty(arg))
            {
                throw new ArgumentException("Parameter cannot be null or empty.", argName);
            }

            // The invalid set depends on the platform but always includes the null character. Any
            // such character gives ArgumentOutOfRangeException, while null or empty input gives
            // ArgumentException.
            if (Path.GetInvalidPathChars().Intersect(arg.ToCharArray()).Any())
            {
                throw new ArgumentOutOfRangeException(argName, "Parameter contains invalid path characters.");
            }
        }

        public static string ConvCRtoBR(this string value)
        {
            return Utility.ConvCRtoBR(value);
        }

        /// <summary>
        /// sanitize defaults to true, so callers must pass false to skip Utility's sanitizing.
        /// </summary>
        public static string ConvToHTML(this string value, bool sanitize = true, bool textArea = false)
        {
            return Utility.ConvToHTML(value, sanitize, textArea);
        }

        public static string ConvToJs(this string value, bool sanitize = true, bool textArea = false)
        {
            return Utility.ConvToJs(value, sanitize, textArea);
        }

        public static bool IsMobile(this string userAgent)
        {
            return Utility.IsMobile(userAgent);
        }

        public static bool IsTablet(this string userAgent)
        {
            return Utility.IsTablet(userAgent);
        }

        public static T FromJson<T>(this string value)
        {
            // Unlike FromJsonString, empty input throws. The text is read as UTF-8, and the data
            // contract of T decides member names, as in ToJson.
            if (string.IsNullOrEmpty(value))
            {
                throw new ArgumentException("value");
            }

            var serializer = new DataContractJsonSerializer(typeof(T));
            using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(value)))
            {
                return (T)serializer.ReadObject(stream);
            }
        }

        public static T FromJsonString<T>(this string value)
        {
            // Empty or null input returns default(T); the camel-case settings match ToJsonString,
            // so its output maps back onto the same properties.
            if (string.IsNullOrEmpty(value))
            {
                return default(T);
            }

            var settings = new JsonSerializerSettings { ContractResolver = new CamelCasePropertyNamesContractResolver() };
            return JsonConvert.DeserializeObject<T>(value, settings);
        }

        public static bool IsNullOrEmpty(this string value)
        {
            return string.IsNullOrEmpty(value);
        }

        public static bool IsNullOrEmptyOrEmptyGuid(this string value)
        {
            // True for null, empty, or text that Guid.TryParse reads as Guid.Empty; text that is
            // not a Guid, such as "abc", gives false.
            if (string.IsNullOrEmpty(value))
            {
                return true;
            }

            Guid guid;
            return Guid.TryParse(value, out guid) && guid == Guid.Empty;
        }

        public static bool IsRule(this string value, string ruleName = "")
        {
            // Removes every '/' and then does a case-insensitive substring search, so
            // "/admin/users".IsRule("adminusers") is true. The default empty ruleName matches any
            // string, and a null value throws NullReferenceException.
            return (value.Replace("/", "")).IndexOf(ruleName, StringComparison.OrdinalIgnoreCase) > -1;
        }

        public static void RaiseMessageToEventLog(
            this string value,
            Utility.CPEventSource source = Utility.CPEventSource.AllComponents,
            EventLogEntryType eventLogEntryType = EventLogEntryType.Error)
        {
            Utility.RaiseMessageToEventLog(source, eventLogEntryType, value);
        }

        public static string Sanitize(this string value, bool textArea = false)
        {
            return Utility.Sanitize(value, textArea);
        }

        public static MemoryStream ToMemoryStream(this string value)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            // Encoding.UTF8.GetBytes writes no byte-order mark; the stream starts at position 0,
            // and the caller must dispose it.
            return new MemoryStream(Encoding.UTF8.GetBytes(value));
        }

        public static Guid TryGetGuid(this string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return new Guid();
            }

            Guid guid;
            // TryParse sets guid to Guid.Empty on failure, so unparseable text returns the same
            // value as empty input.
            Guid.TryParse(value, out guid);
            return guid;
        }
    }
}
