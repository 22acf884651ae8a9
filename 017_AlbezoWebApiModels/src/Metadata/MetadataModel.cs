using System.Collections.Generic;

namespace Albezo.WebApi.Models.Metadata
{
    /// <summary>
    /// Represents metadata for a BO property.
    /// </summary>
    public class MetadataModel : BaseModel
    {
        /// <summary>
        /// Getter and Setter for Metadata.AllowWF.
        /// </summary>
        public bool AllowWF { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.AssociatedEntity.
        /// </summary>
        public string AssociatedEntity { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.BOName.
        /// </summary>
        public string BOName { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.BOPropertyName.
        /// </summary>
        public string BOPropertyName { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.ConditionalFilterFieldName.
        /// </summary>
        internal string ConditionalFilterFieldName { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.DuplicateCheck.
        /// </summary>
        public string DuplicateCheck { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Editable.
        /// </summary>
        public bool Editable { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Entity.
        /// </summary>
        public string Entity { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Field.
        /// </summary>
        public string Field { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.FieldCaption.
        /// </summary>
        public string FieldCaption { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.FieldFormat.
        /// </summary>
        public byte FieldFormat { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.FilteredConditionField.
        /// </summary>
        public bool FilteredConditionField { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Hidden.
        /// </summary>
        public bool Hidden { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.HistoryTracking.
        /// </summary>
        public bool HistoryTracking { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.IsConfigurableField.
        /// </summary>
        public bool IsConfigurableField { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.ITDFlag.
        /// </summary>
        public string ITDFlag { get; set; }
        /// <summary>
        /// Getter and Setter for Language.
        /// </summary>
        public string Language { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.LockedAfterEntry.
        /// </summary>
        public bool LockedAfterEntry { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Mandatory.
        /// </summary>
        public bool Mandatory { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Maximum.
        /// </summary>
        public decimal Maximum { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Minimum.
        /// </summary>
        public decimal Minimum { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.MultiSelect.
        /// </summary>
        public bool MultiSelect { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.PageContentId.
        /// </summary>
        public int PageContentId { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.ResetWF.
        /// </summary>
        public bool ResetWF { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.RowsNumber.
        /// </summary>
        public byte RowsNumber { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.SystemMandatory.
        /// </summary>
        public bool SystemMandatory { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.SystemMaximum.
        /// </summary>
        public int SystemMaximum { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.SystemReadOnly.
        /// </summary>
        public bool SystemReadOnly { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Target.
        /// </summary>
        public bool Target { get; set; }
        /// <summary>
        /// Getter and Setter for Metadata.Targets.
        /// </summary>
        public IEnumerable<string> Targets { get; set; }
    }
}
