using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ConfigurableFields
{
    /// <summary>
    /// Represents a option for a field in configurable fields.
    /// </summary>
    public class FieldOption
    {
        /// <summary>
        ///  Initializes a new instance of the <see cref="FieldOption" /> class.
        /// </summary>
        public FieldOption()
        {
            // Values starts empty and not null, so an option with no choices can be enumerated
            // safely.
            Values = new Dictionary<object, string>();
        }

        /// <summary>
        ///   Gets or sets the associated entity.
        /// </summary>
        /// <value>
        ///   The associated entity.
        /// </value>
        public string AssociatedEntity { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is target.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is target otherwise, <c>false</c>.
        /// </value>
        public bool ConditionalPropertyTarget { get; set; }

        /// <summary>
        /// Gets or sets the conditional value. This field indicates whether the option is used by another option as the conditional value.
        /// e.g options "Location Specific" "Can Override" has conditional value, as it is the condition for enabling/disabling field "Additional Effort Tracking".
        /// </summary>
        public bool ConditionalValueTarget { get; set; }

        /// <summary>
        /// Gets or sets the formula.
        /// </summary>
        /// <value>
        ///   The formula.
        /// </value>
        public string Formula { get; set; }

        /// <summary>
        ///   Gets or sets the identifier.
        /// </summary>
        /// <value>
        ///   The identifier.
        /// </value>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is multi select.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is multi select; otherwise, <c>false</c>.
        /// </value>
        public bool Multi { get; set; }

        /// <summary>
        ///   Gets or sets the values.
        /// </summary>
        /// <value>
        ///   The values.
        /// </value>
        public IDictionary<object, string> Values { get; set; }

    }
}
