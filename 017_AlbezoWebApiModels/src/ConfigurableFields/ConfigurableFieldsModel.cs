namespace Albezo.WebApi.Models.ConfigurableFields
{
    /// <summary>
    /// Wrapper for a list of configurable field results.
    /// </summary>
    public class ConfigurableFieldsModel : BaseModel
    {
        public ConfigurableFieldsModel()
        {
            // The setter is private, so callers add to this list and never replace it.
            Fields = new List<FieldModel>();
        }

        /// <summary>
        /// Field metadata returned in the response of a search operation.
        /// </summary>
        public IList<FieldModel> Fields { get; private set; }
    }
}
