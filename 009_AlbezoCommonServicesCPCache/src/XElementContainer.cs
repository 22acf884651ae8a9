using System.Xml.Linq;

namespace Albezo.CommonServices.CPCache
{
    #region XElementContainer

    /// <summary>
    /// This class is used to wrap an XElement so that we know that
    /// it's an XElement when we deserialise it. Otherwise it's
    /// just an Element.
    /// </summary>
    public class XElementContainer
    {
        #region Private Methods

        /// <summary>
        /// Kept private so outside code builds instances through the public constructor.
        /// </summary>
        private XElementContainer()
        {
        }

        #endregion Private Methods

        #region Public Methods

        /// <summary>Initializes a new instance of the XElementContainer class.</summary>
        /// <param name="wrapper">The wrapper.</param>
        public XElementContainer(object wrapper)
        {
            // The cast throws InvalidCastException for anything that is not an XElement. A null
            // wrapper gives a null data field.
            this.data = (XElement)wrapper;
        }

        #endregion Public Methods

        #region Public Data

        /// <summary>The data.</summary>
        public XElement data;

        #endregion Public Data
    }

    #endregion XElementContainer
}
