namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Keys of the CompetencyMeasure entity. The resource request profile imports it; it uses none of its keys
    /// there.
    /// </summary>
    public static class CompetencyMeasure
    {
    }
}
