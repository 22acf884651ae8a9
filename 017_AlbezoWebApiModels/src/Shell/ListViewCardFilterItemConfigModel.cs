/*
 * One filter choice in a list view card: the field it filters on, plus label and tooltip. Only
 * Field, Label and Tooltip are serialized.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class ListViewCardFilterItemConfigModel : BaseModel, ILabel
    {
        [DataMember]
        public string Field { get; set; }

        #region ILabel

        [DataMember]
        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }

        #endregion ILabel
    }
}
