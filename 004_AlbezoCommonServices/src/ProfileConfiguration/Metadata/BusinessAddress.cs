
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Holds the work location group and work location metadata keys of the three business
    /// addresses (Bus1 main, Bus2 billing, Bus3 shipping). Each property returns its own name.
    /// </summary>
    public static class BusinessAddress
    {
        public static string Bus1WorkGrp { get { return "Bus1WorkGrp"; } }

        public static string Bus1WorkLoc { get { return "Bus1WorkLoc"; } }

        public static string Bus2WorkGrp { get { return "Bus2WorkGrp"; } }

        public static string Bus2WorkLoc { get { return "Bus2WorkLoc"; } }

        public static string Bus3WorkGrp { get { return "Bus3WorkGrp"; } }

        public static string Bus3WorkLoc { get { return "Bus3WorkLoc"; } }
    }
}
