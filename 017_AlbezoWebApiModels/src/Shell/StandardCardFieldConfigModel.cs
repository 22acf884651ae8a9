/*
 * Settings for one field of a standard card, carried as a data contract. Only the properties
 * marked DataMember are serialized, so the Label and Tooltip strings travel with the model while
 * LabelConfig and TooltipConfig stay out of its serialized form.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// One labelled field of a standard card. MetadataField names the metadata entry and FieldName
    /// the path into the card's data.
    /// </summary>
    [DataContract]
    public class StandardCardFieldConfigModel : BaseModel, ILabel
    {
        [DataMember]
        public ActionConfigModel Action { get; set; }

        [DataMember]
        public CardColumnVisibilityEnum CardColumnVisibility { get; set; }

        [DataMember]
        public DataTableModel DataTable { get; set; }

        [DataMember]
        public DateFormatEnum? DateFormat { get; set; }

        [DataMember]
        public string DependsOn { get; set; }

        [DataMember]
        public string FieldName { get; set; }

        [DataMember]
        public FieldTypeEnum FieldType { get; set; }

        [DataMember]
        public ImageMapModel ImageMap { get; set; }

        /// <summary>
        /// Nullable, so an unset value stays distinct from zero lines.
        /// </summary>
        [DataMember]
        public int? MaxLines { get; set; }

        [DataMember]
        public CardColumnVisibilityEnum? MaxLinesLimit { get; set; }

        [DataMember]
        public string MetadataField { get; set; }

        [DataMember]
        public string PostFixFieldName { get; set; }

        [DataMember]
        public int? Precision { get; set; }

        [DataMember]
        public PrefixIconModel PrefixIcon { get; set; }

        [DataMember]
        public bool SupportLineBreak { get; set; }

        #region ILabel

        [DataMember]
        public string Label { get; set; }

        /// <summary>
        /// Not a DataMember, so a deserialized copy has this null even when Label is set. The same
        /// holds for TooltipConfig beside Tooltip.
        /// </summary>
        public LabelModel LabelConfig { get; set; }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }

        #endregion ILabel
    }
}
