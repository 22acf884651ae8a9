namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// The metadata rows of one entity's configurable fields as the repository reads them, kept
    /// serializable so the repository can cache them.
    /// </summary>
    [Serializable]
    public class UDFMetadataDTO
    {
        public UDFMetadataDTO()
        {
            Fields = new List<UDFMetadata>();
        }

        public List<UDFMetadata> Fields { get; set; }
    }
}
