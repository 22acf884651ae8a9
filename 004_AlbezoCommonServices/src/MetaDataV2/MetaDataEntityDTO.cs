/*
 * Carries one metadata row from the repository's Get into MetaDataEntity.GetItem. It inherits the
 * filter class, so it also exposes BOName, BOPropertyName, Language, ApplicationType and Template.
 * Fetch copies BOName and BOPropertyName from those inherited members.
 */
using System;

namespace Albezo.CommonServices.MetaDataV2
{
    public class MetaDataEntityDTO : MetaDataEntityDTOFilter
    {
        public bool AllowWF { get; set; }
        public string ColumnName { get; set; }
        public string ConditionalFilterFieldName { get; set; }
        public Guid CreatedBy { get; set; }
        /// <summary>
        /// Kept as a plain DateTime here; MetaDataEntity.Fetch converts it to SmartDate.
        /// </summary>
        public DateTime CreatedOn { get; set; }
        public string DuplicateCheck { get; set; }
        public string Entity { get; set; }
        public string Field { get; set; }
        public string FieldCaption { get; set; }
        public byte FieldFormat { get; set; }
        public bool FilteredConditionField { get; set; }
        public string Format { get; set; }
        /// <summary>
        /// Hidden, LockedAfterEntry, Mandatory, NotEditable and SystemMandatory are strings, and
        /// the entity treats only "1" as set.
        /// </summary>
        public string Hidden { get; set; }
        public bool HistoryTracking { get; set; }
        public string LockedAfterEntry { get; set; }
        public string Mandatory { get; set; }
        public decimal Maximum { get; set; }
        public int MetadataType { get; set; }
        public decimal Minimum { get; set; }
        public bool MultiSelect { get; set; }
        public string NotEditable { get; set; }
        public int PageContentId { get; set; }
        public bool ResetWF { get; set; }
        public byte RowsNumber { get; set; }
        public string SystemMandatory { get; set; }
        public int SystemMaximum { get; set; }
        public bool SystemReadOnly { get; set; }
        public string TableName { get; set; }
        public Guid UpdatedBy { get; set; }
        public DateTime UpdatedOn { get; set; }
    }
}
