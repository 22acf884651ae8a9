/*
 * The field shown by a list view card: a data list and a field type, plus label data.
 * ListViewCardConfigModel reads DataList.Headers when it collects labels.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class ListViewCardFieldConfigModel : BaseModel, ILabel
    {
        [DataMember]
        public DataListModel DataList { get; set; }

        [DataMember]
        public FieldTypeEnum FieldType { get; set; }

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
