/*
 * Reads form and query-string values from an HttpRequest and accepts each one only if it passes a
 * check: it must name an enum member, appear in an allow-list, use a restricted character set, or
 * convert to a type. Most Get methods throw for an empty key or an absent field. When the check
 * fails, they call TerminateRequest, which logs to the event log and ends the response with status
 * 500. Try methods never end the response; they return String.Empty, a caller-supplied default or
 * default(T) instead. Typed reads go through GetSafeHttpRequestValue or
 * TryGetSafeHttpRequestValue, which parse XElement directly and otherwise use the type's
 * TypeDescriptor converter.
 */
using System.Collections;

namespace Albezo.CommonServices.Extensions
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Linq;
    using System.Web;
    using System.Xml.Linq;

    public static class HttpRequestExtensions
    {
        
        public static string GetFormEnum<TEnum>(this HttpRequest value, string key) where TEnum : struct, 
                                                                                                       IComparable, IFormattable, IConvertible
        {

            // Unlike the other Get methods, an empty key here returns String.Empty instead of
            // throwing.
            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            if (!typeof(TEnum).IsEnum)
            {
                throw new ArgumentException("TEnum");
            }

            var result = value.Form[key];
            if (result == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            TEnum enumResult;
            // Enum.TryParse accepts member names (case-sensitive) and numbers. A parsed value is
            // checked by its ToString, so a number passes only when it maps to a named member. For
            // an enum {Red = 0, Green = 1}, "1" and "Green" pass, while "5" and "green" end the
            // request. The raw text, such as "1", is what gets returned, not the member name.
            if (!Enum.IsDefined(typeof(TEnum), Enum.TryParse(result, out enumResult) ? enumResult.ToString() : result))
            {
                TerminateRequest();
            }

            return result;
        }

        /// <summary>
        /// Throws for an empty key or an absent field; a value that cannot be converted to T ends
        /// the request, as described at GetSafeHttpRequestValue.
        /// </summary>
        public static T GetFormValue<T>(this HttpRequest value, string key)
        {
            return GetSafeHttpRequestValue<T>(value.Form, key);
        }

        public static string GetFormValue(
            this HttpRequest value,
            string key,
            ICollection<string> safeValues)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("key");
            }

            // A null or empty allow-list counts as a caller error and throws, rather than
            // rejecting every value.
            if ((safeValues == null) || (safeValues.Count == 0))
            {
                throw new ArgumentException("safeValues");
            }

            var result = value.Form[key];
            if (result == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            // Matching uses the collection's own Contains: for a List<string> it is exact and
            // case-sensitive, while a HashSet built with a comparer uses that comparer.
            if (!safeValues.Contains(result))
            {
                TerminateRequest();
            }

            return result;
        }

        public static string GetFormValue(
            this HttpRequest value,
            string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("key");
            }

            var result = value.Form[key];
            if (result == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            // Each character must pass IsLegalCharacter, and an empty field has no characters, so
            // it passes. For example "12/05, A-B" passes, while "a;b" or "x=1" ends the request.
            if (result.Any(c => !IsLegalCharacter(c)))
            {
                TerminateRequest();
            }

            return result;
        }

        /// <summary>
        /// Same rules as GetFormEnum, applied to the query string.
        /// </summary>
        public static string GetQueryStringEnum<TEnum>(this HttpRequest value, string key) where TEnum : struct, 
                                                                                                             IComparable, IFormattable, IConvertible
        {

            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            if (!typeof(TEnum).IsEnum)
            {
                throw new ArgumentException("TEnum");
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            TEnum enumResult;
            if (!Enum.IsDefined(typeof(TEnum), Enum.TryParse(result, out enumResult) ? enumResult.ToString() : result))
            {
                TerminateRequest();
            }

            return result;
        }

        public static T GetQueryStringValue<T>(this HttpRequest value, string key)
        {
            return GetSafeHttpRequestValue<T>(value.QueryString, key);
        }

        public static string GetQueryStringValue(
            this HttpRequest value,
            string key)
        {
            // Query-string counterpart of the character-checked GetFormValue, with the same
            // exceptions and character set.
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("key");
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            if (result.Any(c => !IsLegalCharacter(c)))
            {
                TerminateRequest();
            }

            return result;
        }

        public static string GetQueryStringValue(
            this HttpRequest value,
            string key,
            ICollection<string> safeValues)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("key");
            }

            if ((safeValues == null) || (safeValues.Count == 0))
            {
                throw new ArgumentException("safeValues");
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            if (!safeValues.Contains(result))
            {
                TerminateRequest();
            }

            return result;
        }

        /// <summary>
        /// True only when the key is absent or empty in both the query string and the form; a
        /// non-empty value in either gives false. An empty key throws ArgumentOutOfRangeException
        /// here, not ArgumentException.
        /// </summary>
        public static bool IsNullOrEmpty(this HttpRequest value, string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentOutOfRangeException("key");
            }

            return String.IsNullOrEmpty(value.QueryString[key]) && String.IsNullOrEmpty(value.Form[key]);
        }

        public static string TryGetFormEnum<TEnum>(this HttpRequest value, string key) where TEnum : struct, 
                                                                                                          IComparable, IFormattable, IConvertible
        {
            // A non-enum TEnum returns String.Empty here instead of throwing.
            if (!typeof(TEnum).IsEnum)
            {
                return String.Empty;
            }

            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            var result = value.Form[key];
            if (result == null)
            {
                return String.Empty;
            }

            TEnum enumResult;
            if (!Enum.IsDefined(typeof(TEnum), Enum.TryParse(result, out enumResult) ? enumResult.ToString() : result))
            {
                // Values that fail the same enum test as GetFormEnum become String.Empty.
                result = String.Empty;
            }

            return result;
        }

        public static string TryGetFormValue(
            this HttpRequest value,
            string key,
            string defaultValue = "")
        {
            // An empty key or an absent field returns String.Empty, not defaultValue; defaultValue
            // is used only when the value holds an illegal character.
            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            var result = value.Form[key];
            if (result == null)
            {
                return String.Empty;
            }

            if (result.Any(c => !IsLegalCharacter(c)))
            {
                result = defaultValue;
            }

            return result;
        }

        /// <summary>
        /// Any failure gives default(T), so for a value type such as int, an absent field and a
        /// literal "0" both return 0.
        /// </summary>
        public static T TryGetFormValue<T>(this HttpRequest value, string key)
        {
            return TryGetSafeHttpRequestValue<T>(value.Form, key);
        }

        public static string TryGetFormValue(
            this HttpRequest value,
            string key,
            ICollection<string> safeValues,
            string defaultValue = "")
        {
            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            // A null or empty allow-list returns String.Empty instead of throwing.
            if ((safeValues == null) || (safeValues.Count == 0))
            {
                return String.Empty;
            }

            var result = value.Form[key];
            if (result == null)
            {
                return String.Empty;
            }

            // A value outside the list is swapped for defaultValue, while an absent field still
            // returns String.Empty.
            if (!safeValues.Contains(result))
            {
                result = defaultValue;
            }

            return result;
        }

        public static string TryGetQueryStringEnum<TEnum>(this HttpRequest value, string key) where TEnum : struct, 
                                                                                                                IComparable, IFormattable, IConvertible
        {

            if (!typeof(TEnum).IsEnum)
            {
                return String.Empty;
            }

            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                return String.Empty;
            }

            TEnum enumResult;
            if (!Enum.IsDefined(typeof(TEnum), Enum.TryParse(result, out enumResult) ? enumResult.ToString() : result))
            {
                result = String.Empty;
            }

            return result;
        }

        public static string TryGetQueryStringValue(
            this HttpRequest value,
            string key,
            string defaultValue = "")
        {
            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                return String.Empty;
            }

            if (result.Any(c => !IsLegalCharacter(c)))
            {
                result = defaultValue;
            }

            return result;
        }

        public static string TryGetQueryStringValue(
            this HttpRequest value,
            string key,
            ICollection<string> safeValues,
            string defaultValue = "")
        {
            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            if ((safeValues == null) || (safeValues.Count == 0))
            {
                return String.Empty;
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                return String.Empty;
            }

            if (!safeValues.Contains(result))
            {
                result = defaultValue;
            }

            return result;
        }

        public static string TryGetQueryStringValue(
            this HttpRequest value,
            string key,
            ICollection<string> safeValues,
            IEqualityComparer<string> comparer,
            string defaultValue = "")
        {
            if (string.IsNullOrEmpty(key))
            {
                return String.Empty;
            }

            if ((safeValues == null) || (safeValues.Count == 0))
            {
                return String.Empty;
            }

            var result = value.QueryString[key];
            if (result == null)
            {
                return String.Empty;
            }

            // Enumerable.Contains uses the given comparer: StringComparer.OrdinalIgnoreCase lets
            // "DESC" match "desc", and the request's own text is returned, not the list entry. A
            // null comparer falls back to default string equality.
            if (!safeValues.Contains(result, comparer))
            {
                result = defaultValue;
            }

            return result;
        }

        public static T TryGetQueryStringValue<T>(this HttpRequest value, string key)
        {
            return TryGetSafeHttpRequestValue<T>(value.QueryString, key);
        }

        #region Private methods

        private static T GetSafeHttpRequestValue<T>(NameValueCollection nameValueCollection, string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentException("key");
            }

            var value = nameValueCollection[key];
            if (value == null)
            {
                throw new ArgumentOutOfRangeException("key");
            }

            try
            {
                if (typeof(T) == typeof(XElement))
                {
                    // XML values are parsed directly rather than through a converter; malformed
                    // XML throws into the catch below.
                    return (T)(object)XElement.Parse(value);
                }

                var tc = TypeDescriptor.GetConverter(typeof(T));

                // A type whose converter cannot read strings ends the request before any
                // conversion is attempted.
                if (!tc.CanConvertFrom(typeof(String)))
                {
                    TerminateRequest();
                }

                // For int, "42" returns 42. For "4x" the converter throws, and the catch runs
                // TerminateRequest and then rethrows the original exception.
                return (T)tc.ConvertFrom(value);
            }
            catch (Exception)
            {
                TerminateRequest();
                throw;
            }
        }

        private static void TerminateRequest()
        {
            // The stack trace is logged with the fixed message so that the failing read can be
            // found.
            Utility.RaiseMessageToEventLog(
                Utility.CPEventSource.AllComponents,
                EventLogEntryType.Error,
                string.Format(
                    "{0}\nStackTrace:{1}",
                    "ERROR - Data appears to have been tampered with as it fails to pass integrity check.",
                    Environment.StackTrace));

            HttpContext.Current.Response.StatusCode = 500;
            HttpContext.Current.Response.StatusDescription =
                "ERROR - Data appears to have been tampered with as it fails to pass integrity check.";
            // Needs a current HttpContext. HttpResponse.End normally stops the request by throwing
            // ThreadAbortException, so code after a TerminateRequest call is not expected to run.
            HttpContext.Current.Response.End();
        }

        private static T TryGetSafeHttpRequestValue<T>(NameValueCollection nameValueCollection, string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                // Each failure path returns default(T): empty key, absent value, a converter that
                // cannot read strings, or any exception.
                return default(T);
            }

            var value = nameValueCollection[key];
            if (value == null)
            {
                return default(T);
            }

            try
            {
                if (typeof(T) == typeof(XElement))
                {
                    return (T)(object)XElement.Parse(value);
                }

                // An empty string for a Guid returns Guid.Empty without calling the converter.
                if (typeof(T) == typeof(Guid) && value.Equals(string.Empty, StringComparison.OrdinalIgnoreCase))
                {
                    return default(T);
                }

                var tc = TypeDescriptor.GetConverter(typeof(T));

                if (!tc.CanConvertFrom(typeof(String)))
                {
                    return default(T);
                }

                return (T)tc.ConvertFrom(value);
            }
            catch (Exception)
            {
                return default(T);
            }
        }

        private static bool IsLegalCharacter(char x)
        {

            // Char.IsLetterOrDigit covers all of Unicode, so accented letters and non-Latin digits
            // pass; besides those, only hyphen, comma, space, slash and period are allowed.
            return (x == '-' || x == ',' || x == ' ' || x == '/' || x == '.' || Char.IsLetterOrDigit(x));
        }
        #endregion
    }
}
