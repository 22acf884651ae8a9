namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Key and column label of the competency type in qualification tables. The key returns its
    /// own name; the label is that of the resource profile's qualifications table.
    /// </summary>
    public static class CompetencyType
    {
        public static string CompetencyTypeName { get { return "CompetencyTypeName"; } }

        public static int CompetencyPcid { get { return 63311; } }
    }
}
