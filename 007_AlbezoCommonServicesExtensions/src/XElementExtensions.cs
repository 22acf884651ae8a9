/*
 * Null and emptiness checks for XElement; IsNullOrEmpty treats an element as empty when its
 * combined descendant text is empty, even if it has attributes or empty child elements.
 */
namespace Albezo.CommonServices.Extensions
{
    using System.Xml.Linq;

    public static class XElementExtensions
    {
        public static bool IsNullOrEmpty(this XElement value)
        {
            return ((value == null) || (value.Value.Length == 0));
        }
        public static bool IsNull(this XElement value)
        {
            return (value == null);
        }
    } 
}
