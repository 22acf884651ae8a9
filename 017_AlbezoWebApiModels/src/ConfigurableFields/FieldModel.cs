namespace Albezo.WebApi.Models.ConfigurableFields
{
    /// <summary>
    /// One configurable field, holding its metadata flags and its current value.
    /// </summary>
    public class FieldModel
    {
        public FieldModel()
        {
            // The setter is internal, so outside code always sees the value made here and never
            // null.
            Value = new FieldValueModel();
        }

        /// <summary>
        /// Field Id that identifies the field in the Config File.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// A combination of ConfigurableFieldsMetadata flags, not a single value.
        /// </summary>
        public ConfigurableFieldsMetadata Metadata { get; set; }

        public FieldValueModel Value { get; internal set; }
    }
}
