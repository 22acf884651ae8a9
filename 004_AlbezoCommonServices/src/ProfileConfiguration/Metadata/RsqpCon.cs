namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Keys and page-content ids of the resource request profile (section prefix RSQP). Each key
    /// property returns its own name. The qualifications label is the one of the resource
    /// profile's qualifications card; the submitted labels are those of the same summary places
    /// in the request profile.
    /// </summary>
    public static class RsqpCon
    {
        public static int QualificationPcid { get { return 98185; } }

        public static string QualificationsData { get { return "QualificationsData"; } }

        public static string ResourceRequestQualifications { get { return "ResourceRequestQualifications"; } }

        public static int ResourceRequestSubmittedPcid { get { return 66555; } }

        public static int SubmittedOnPcid { get { return 66557; } }
    }
}
