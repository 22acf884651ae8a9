/*
 * Abstract base for column headers that adds alignment, width and label data to the column fields.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public abstract class DataTableHeaderBaseModel : DataTableColumnBaseModel, ILabel, IFeature
    {
        [DataMember]
        public DataTableColumnAlignmentEnum Alignment { get; set; }

        #region ILabel

        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        /// <summary>
        /// Text mirrors Label and carries it into serialization, because Label has no DataMember;
        /// LabelConfig and TooltipConfig are not serialized at all.
        /// </summary>
        [DataMember]
        public string Text { get { return Label; } }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }

        #endregion ILabel

        [DataMember]
        public string Width { get; set; }
    }
}
