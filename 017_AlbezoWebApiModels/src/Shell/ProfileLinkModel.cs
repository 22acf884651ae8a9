namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Profile URL of an entity type, keyed by the entity abbreviation (TableAbbrev).
    /// </summary>
    public class ProfileLinkModel
    {
        public string EntityAbbreviation { get; set; }

        public string ProfileUrl { get; set; }
    }
}
