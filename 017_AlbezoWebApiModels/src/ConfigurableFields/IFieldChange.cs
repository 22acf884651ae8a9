/*
 * A field change as an id, key and value string, implemented by FieldChangeModel.
 */
namespace Albezo.WebApi.Models.ConfigurableFields
{
    public interface IFieldChange
    {
        string FieldId { get; set; }

        string Key { get; set; }

        string Value { get; set; }
    }
}
