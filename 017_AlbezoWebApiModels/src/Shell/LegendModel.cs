/*
 * One legend entry for a data list column. Only Color, Icon, Id and Label are marked DataMember,
 * so Tooltip and both config objects stay out of data-contract serialization.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class LegendModel : ILabel
    {
        [DataMember]
        public string Color { get; set; }

        [DataMember]
        public string Icon { get; set; }

        [DataMember]
        public string Id { get; set; }

        [DataMember]
        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }
    }
}
