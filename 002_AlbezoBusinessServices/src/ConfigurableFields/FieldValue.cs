namespace Albezo.BusinessServices.ConfigurableFields
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// The stored value of one configurable field. A code field holds its chosen codes (id and
    /// description) in CodeValues, in the order they were chosen, and the shared code detail of a
    /// code in SharedCodeValues; text, number and date fields hold one of the other values.
    /// </summary>
    [Serializable]
    public class FieldValue
    {
        public FieldValue()
        {
            CodeValues = new List<KeyValuePair<Guid, string>>();
            SharedCodeValues = new List<KeyValuePair<Guid, Guid>>();
        }

        public IList<KeyValuePair<Guid, string>> CodeValues { get; private set; }

        public DateTime? DateValue { get; set; }

        /// <summary>
        /// True when no code, text, number or date is held; an all-zero code counts as none.
        /// </summary>
        public bool IsEmpty =>
            !CodeValues.Any(x => x.Key != Guid.Empty)
            && string.IsNullOrEmpty(TextValue)
            && !NumericValue.HasValue
            && !DateValue.HasValue;

        public decimal? NumericValue { get; set; }

        public IList<KeyValuePair<Guid, Guid>> SharedCodeValues { get; private set; }

        public string TextValue { get; set; }
    }
}
