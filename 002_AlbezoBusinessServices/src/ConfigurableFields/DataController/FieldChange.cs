namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using Albezo.WebApi.Models.ConfigurableFields;

    /// <summary>
    /// One change a client makes to a configurable field: FieldId names the field without its
    /// entity prefix, Key carries a chosen code id and Value the text, number or date as typed.
    /// A multi-select code field sends one change per chosen code.
    /// </summary>
    public class FieldChange : IFieldChange
    {
        public string FieldId { get; set; }

        public string Key { get; set; }

        public string Value { get; set; }
    }
}
