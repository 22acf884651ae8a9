using System.Linq;
using Albezo.CommonServices.Extensions;
using Csla;
using System.Xml.Linq;

namespace Albezo.CommonServices.ServerCookie
{
    partial class ServerCookieEntity
    {
        /// <summary>
        /// Parsed form of XMLStr, filled only by fetch; stays null when the text is empty or not
        /// valid XML. XElement is not serializable, so the parse stays out of the object's
        /// serialized form (the data portal clones the object on save).
        /// </summary>
        [System.NonSerialized]
        private XElement _cookieXml;

        #region Methods

        public bool GetCookieFlag(string key)
        {
            key.ArgumentIsNotNull("key");
            // A flag is true only when the first matching element holds exactly "1"; a missing
            // element or unparsed XML reads as false.
            return GetCookieElementValue(key) == "1";
        }

        private string GetCookieElementValue(string key)
        {
            return _cookieXml?.Descendants(key).FirstOrDefault()?.Value ?? string.Empty;
        }

        #endregion
    }
}
