/*
 * Exposes fixed #RRGGBB hex color strings through read-only static properties.
 */
namespace Albezo.CommonServices.ProfileConfiguration
{
    public class Colors
    {
        public static string Active { get { return "#108D7F"; } }
        public static string Alert { get { return "#E00909"; } }
        public static string Chip { get { return "#DCDFE4"; } }
        public static string Confirmation { get { return "#48B981"; } }
        public static string FieldValue { get { return "#221F20"; } }
        public static string Label { get { return "#707070"; } }
        public static string Warning { get { return "#FF9646"; } }

        /// <summary>
        /// Unlike the properties, this writable static field can be reassigned, changing the value
        /// for every later reader.
        /// </summary>
        public static string ListOrSummaryLabel = "#818181";
    }
}
