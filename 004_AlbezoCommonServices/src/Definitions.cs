namespace Albezo.CommonServices
{
    /// <summary>
    /// Title definition keys used in profile labels (DefinitionModel): the title type and the
    /// definition items. Each value is its own name.
    /// </summary>
    public static class Definitions
    {
        public const string SingularTitle = "SingularTitle";

        public const string Engagement = "Engagement";

        public const string Resource = "Resource";
    }
}
