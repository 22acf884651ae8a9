namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Keys and page-content ids of a profile's record history card. Each key property returns
    /// its own name; the ids are those the other profiles' record history cards show.
    /// </summary>
    public static class RecordHistory
    {
        public static string CreatedBy { get { return "CreatedBy"; } }

        public static int CreatedByPcid { get { return 64466; } }

        public static string CreatedOnUtc { get { return "CreatedOnUtc"; } }

        public static int CreatedOnPcid { get { return 76112; } }

        public static int RecordHistoryPcid { get { return 66075; } }

        public static string Status { get { return "Status"; } }

        public static string UpdatedBy { get { return "UpdatedBy"; } }

        public static int UpdatedByPcid { get { return 64475; } }

        public static string UpdatedOnUtc { get { return "UpdatedOnUtc"; } }

        public static int UpdatedOnPcid { get { return 70272; } }

        public static int ViewHistoryPcid { get { return 66076; } }
    }
}
