namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;

    /// <summary>
    /// The metadata of one configurable field for one resource: Field is its name without the
    /// entity prefix ("Text1"), Item the full item name ("TaskText1") the value tables key by.
    /// Calculation is above zero for a calculated field; CalculateFrequency -2 recalculates it on
    /// every save.
    /// </summary>
    [Serializable]
    public class UDFMetadata
    {
        public string AssociatedEntity { get; set; }

        public int CalculateFrequency { get; set; }

        public int Calculation { get; set; }

        public string Caption { get; set; }

        /// <summary>
        /// 0 for no duplicate check, otherwise the UDFDataAccess.UDFDuplicateCheck severity.
        /// </summary>
        public byte DuplicateCheck { get; set; }

        public string Field { get; set; }

        public FieldFormat FieldFormat { get; set; }

        public bool Hidden { get; set; }

        public string Item { get; set; }

        public bool LockedAfterEntry { get; set; }

        public bool Mandatory { get; set; }

        /// <summary>
        /// Text length limits for text fields, value limits for number fields; null or 0 sets no
        /// limit.
        /// </summary>
        public decimal? Maximum { get; set; }

        public decimal? Minimum { get; set; }

        public bool MultiSelect { get; set; }

        public bool NotEditable { get; set; }
    }
}
