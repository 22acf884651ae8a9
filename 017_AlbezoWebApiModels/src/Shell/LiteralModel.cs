/*
 * A label variant that holds a fixed string value.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class LiteralModel : LabelModel
    {
        public string Value { get; set; }
    }
}
