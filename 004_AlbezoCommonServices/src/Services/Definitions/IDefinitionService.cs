namespace Albezo.CommonServices.Services.Definitions
{
    /// <summary>
    /// Gives the configured titles of an entity definition (TitleDefinition): the profile
    /// configurations name the title types after its members.
    /// </summary>
    public interface IDefinitionService
    {
        /// <summary>The singular title configured for the item, e.g. "Customer".</summary>
        string SingularTitle(string item);
    }
}
