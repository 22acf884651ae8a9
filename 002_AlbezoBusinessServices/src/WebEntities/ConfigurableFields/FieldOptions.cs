using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ConfigurableFields
{
    /// <summary>
    /// Represents the options of the fields in configurable fields
    /// </summary>
    public class FieldOptions
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="FieldOptions" /> class.
        /// </summary>
        /// <param name="options">The options.</param>
        public FieldOptions(IEnumerable<FieldOption> options = null) => Fields = new List<FieldOption>(options ?? new List<FieldOption>());

        /// <summary>
        /// Initializes a new instance of the <see cref="FieldOptions" /> class.
        /// </summary>
        public FieldOptions()
        {
            // Without arguments this constructor is chosen rather than the one with an optional
            // parameter, and both leave Fields empty but not null.
            Fields = new List<FieldOption>();
        }

        /// <summary>
        ///   Gets or sets the fields.
        /// </summary>
        /// <value>
        ///   The fields.
        /// </value>
        public IList<FieldOption> Fields { get; set; }
    }
}
