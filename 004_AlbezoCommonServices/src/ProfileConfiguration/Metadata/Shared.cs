namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Argument names of the legacy history page (/Core/Customer/rpCustomerHistory.asp reads
    /// "type" and "referenceId", as the project and opportunity profiles pass them) and the data
    /// path of the resource request.
    /// </summary>
    public static class Shared
    {
        public static string ResourceRequestCamel { get { return "resourceRequest"; } }

        public static string ResourceRequestIdParam { get { return "referenceId"; } }

        public static string TypeParam { get { return "type"; } }
    }
}
