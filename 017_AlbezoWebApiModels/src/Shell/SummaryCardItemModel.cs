using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// One item of a summary row: a field value with an optional image, label, postfix label and
    /// tooltip.
    /// </summary>
    [DataContract]
    public class SummaryCardItemModel : BaseModel
    {
        [DataMember]
        public string FieldName { get; set; }

        [DataMember]
        public FieldTypeEnum FieldType { get; set; }

        [DataMember]
        public ImageInfoModel Image { get; set; }

        [DataMember]
        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        /// <summary>
        /// The label configs that are set, in the order label, postfix label, tooltip.
        /// </summary>
        public IEnumerable<LabelModel> LabelConfigs
        {
            get
            {
                if (LabelConfig != null) yield return LabelConfig;
                if (PostFixLabelConfig != null) yield return PostFixLabelConfig;
                if (TooltipConfig != null) yield return TooltipConfig;
            }
        }

        [DataMember]
        public string MetadataField { get; set; }

        [DataMember]
        public string PostFixFieldName { get; set; }

        [DataMember]
        public string PostFixLabel { get; set; }

        public LabelModel PostFixLabelConfig { get; set; }

        [DataMember]
        public int? Precision { get; set; }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }
    }
}
