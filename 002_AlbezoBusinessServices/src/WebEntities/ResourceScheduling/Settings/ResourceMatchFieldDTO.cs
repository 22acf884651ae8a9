/*
 * Plain data holder of three settable strings, Entity, AliasName and Caption, with no validation.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings
{
    public class ResourceMatchFieldDTO
    {
        public string Entity { get; set; }
        public string AliasName { get; set; }
        public string Caption { get; set; }
    }

}
