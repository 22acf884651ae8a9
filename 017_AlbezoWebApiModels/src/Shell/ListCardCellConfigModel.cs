/*
 * One cell of a list card row: the field it shows, an optional postfix field, its field type, and
 * optional date format and precision, plus label data.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class ListCardCellConfigModel : BaseModel, ILabel
	{
        private string _fieldName;

        [DataMember]
        public DateFormatEnum? DateFormat { get; set; }

        /// <summary>
        /// FieldName is stored raw and passed through ToCamelCase on each read. DateFormat and
        /// Precision are nullable here, so unlike the column base's Precision, which defaults to 2,
        /// they stay null until set.
        /// </summary>
        [DataMember]
        public string FieldName { get { return _fieldName.ToCamelCase(); } set { _fieldName = value; } }

        [DataMember]
        public FieldTypeEnum FieldType { get; set; }

		[DataMember]
        public string PostFixFieldName { get; set; }

        [DataMember]
        public int? Precision { get; set; }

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
