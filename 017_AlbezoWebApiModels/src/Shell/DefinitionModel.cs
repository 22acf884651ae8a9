/*
 * A label variant that names an item and a title definition type.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class DefinitionModel : LabelModel
    {
        public string Item { get; set; }

        public string TitleDefinitionType { get; set; }
    }
}
