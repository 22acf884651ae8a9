using System.Collections.Generic;

namespace Albezo.WebApi.Models.Metadata
{
    /// <summary>
    /// Represents metadata for a BO.
    /// </summary>
    public class MetadataListModel : BaseModel
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        public MetadataListModel() {
            // Metadata has a private setter, so this is its only assignment; the list starts empty
            // and callers fill it in place.
            this.Metadata = new List<MetadataModel>();
        }
        /// <summary>
        /// Metadata List
        /// </summary>
        public IList<MetadataModel> Metadata { get; private set; }
    }
}
