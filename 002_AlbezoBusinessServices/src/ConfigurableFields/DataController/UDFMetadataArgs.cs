namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;
    using Albezo.CommonServices;

    /// <summary>
    /// Selects the configurable field metadata of one entity as one resource sees it: the language
    /// and ITD flag pick the captions, the request type (RequestType) and billing office narrow
    /// which fields are available.
    /// </summary>
    [Serializable]
    public class UDFMetadataArgs
    {
        public UDFMetadataArgs()
        {
            Language = "E";
            RequestType = string.Empty;
        }

        public Guid BillingOfficeId { get; set; }

        public UDFEntity Entity { get; set; }

        public bool Itd { get; set; }

        public string Language { get; set; }

        public string RequestType { get; set; }

        public Guid ResourceId { get; set; }
    }
}
