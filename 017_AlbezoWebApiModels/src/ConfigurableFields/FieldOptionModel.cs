namespace Albezo.WebApi.Models.ConfigurableFields
{
    /// <summary>
    /// A set of allowed values for a dependent field after filtering.
    /// </summary>
    public class FieldOptionModel
    {
        public FieldOptionModel()
        {
            // Made in the constructor, but the public setter lets callers replace it, with null
            // too.
            Values = new List<IdentityModel<Guid>>();
        }

        /// <summary>
        /// FieldLink mapping for the filtered value types.
        /// </summary>
        public string AssociatedEntity { get; set; }

        /// <summary>
        /// ID of the dependent field.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Indicates whether or not this FieldOption is from the config file.
        /// </summary>
        public bool Static { get; set; }

        /// <summary>
        /// Included list of values for a given set of filter values passed in the Search Condition.
        /// </summary>
        public IList<IdentityModel<Guid>> Values { get; set; }
    }
}
