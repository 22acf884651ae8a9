/*
 * Holds one value of a code type: the code type it belongs to, an untyped key and a string value.
 */
namespace Albezo.BusinessServices.Repositories.ConfigurableFields
{
    public class CodeTypeValueDTO
    {
        public string CodeType { get; set; }
        public object Key { get; set; }
        public string Value { get; set; }
    }
}
