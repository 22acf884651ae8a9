#region Directives

using System.Xml;

#endregion Directives

namespace Albezo.CommonServices.Cognos.OData
{
    /// <summary>
    /// Provides extension methods for <see cref="System.Xml.XmlNode"/>.
    /// </summary>
    public static class XmlNodeExtensions
    {
        /// <summary>
        /// Sets the <see cref="System.Xml.XmlNode.InnerText"/> of this node, if the node is not null.
        /// </summary>
        /// <param name="node"> The node on which to set the inner text. </param>
        /// <param name="value"> The value to assign to <see cref="System.Xml.XmlNode.InnerText"/> . </param>
        public static void SetInnerText(this XmlNode node, string value)
        {
            // A null node is ignored, so callers can chain this after a SelectSingleNode that
            // found nothing.
            if (node == null)
            {
                return;
            }
            node.InnerText = value;
        }

        /// <summary>
        /// Sets the <see cref="System.Xml.XmlNode.InnerXml"/> of this node, if the node is not null.
        /// </summary>
        /// <param name="node"> The node on which to set the inner XML. </param>
        /// <param name="value"> The value to assign to <see cref="System.Xml.XmlNode.InnerXml"/> . </param>
        public static void SetInnerXml(this XmlNode node, string value)
        {
            // A null node is ignored, like SetInnerText; a value that is not well-formed XML still
            // throws from the InnerXml setter.
            if (node == null)
            {
                return;
            }
            node.InnerXml = value;
        }
    }
}
