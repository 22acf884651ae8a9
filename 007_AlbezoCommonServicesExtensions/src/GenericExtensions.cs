/*
 * Generic helpers: an interval test over comparable values, a membership test against an argument
 * list, and JSON output through either DataContractJsonSerializer or Newtonsoft.Json with
 * camel-cased property names.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.Serialization.Json;
    using System.Text;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Serialization;

    public static class GenericExtensions
    {
        public static bool Between<T>(
            this T number,
            T low,
            T high,
            IntervalComparisonOptions intervalComparisonOptions = IntervalComparisonOptions.Closed)
            where T : IComparable, IComparable<T>, IEquatable<T>
        {
            // Closed is the default and also handles any option not listed, and it includes both
            // ends. For 5 with low 1 and high 5, Closed and LeftOpen return true, while Open and
            // RightOpen return false.
            switch (intervalComparisonOptions)
            {
                case IntervalComparisonOptions.Open:
                    return number.CompareTo(low) > 0 && number.CompareTo(high) < 0;
                case IntervalComparisonOptions.LeftOpen:
                    return number.CompareTo(low) > 0 && number.CompareTo(high) <= 0;
                case IntervalComparisonOptions.RightOpen:
                    return number.CompareTo(low) >= 0 && number.CompareTo(high) < 0;
                default:
                    return number.CompareTo(low) >= 0 && number.CompareTo(high) <= 0;
            }
        }

        public static bool In<T>(this T item, params T[] list)
        {
            // List.Contains uses the default equality comparer for T, so a null item matches a
            // null entry; a null array makes the List constructor throw.
            return new List<T>(list).Contains(item);
        }

        public static string ToJson<T>(this T obj)
        {
            // Nullable value types count as value types here, so a null int? is not rejected and
            // goes on to the serializer.
            if (!typeof(T).IsValueType && obj == null)
            {
                throw new ArgumentNullException("obj");
            }

            var serializer = new DataContractJsonSerializer(typeof(T));
            using (var stream = new MemoryStream())
            {
                serializer.WriteObject(stream, obj);
                return Encoding.UTF8.GetString(stream.ToArray());
            }
        }

        public static string ToJsonString<T>(this T obj)
        {
            if (!typeof(T).IsValueType && obj == null)
            {
                throw new ArgumentNullException("obj");
            }

            var settings = new JsonSerializerSettings { ContractResolver = new CamelCasePropertyNamesContractResolver() };
            return JsonConvert.SerializeObject(obj, settings);
        }
    }
}
