namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Keys of staffing entities. Each key property returns its own name.
    /// </summary>
    public static class Staffing
    {
        /// <summary>
        /// A staffing assignment: its initiator, and the summary label the request profile gives
        /// the initiator.
        /// </summary>
        public static class Assignment
        {
            public static string InitiatorName { get { return "InitiatorName"; } }

            public static int RequestInitiatorPcid { get { return 66558; } }
        }
    }
}
