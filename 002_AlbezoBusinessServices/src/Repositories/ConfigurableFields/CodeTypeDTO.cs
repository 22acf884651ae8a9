/*
 * Holds a code type's settings as settable properties with no behavior: an identifier, an
 * associated entity, a formula and three boolean flags.
 */
namespace Albezo.BusinessServices.Repositories.ConfigurableFields
{
    public class CodeTypeDTO
    {
        public string AssociatedEntity { get; set; }
        public bool ConditionalPropertyTarget { get; set; }
        public bool ConditionalValueTarget { get; set; }
        public string Formula { get; set; }
        public string Id { get; set; }
        public bool Multi { get; set; }
    }
}
