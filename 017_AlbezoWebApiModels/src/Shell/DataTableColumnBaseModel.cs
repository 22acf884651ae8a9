/*
 * Abstract base for table columns: data type, date format, metadata field defaulting to empty, and
 * precision defaulting to 2.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public abstract class DataTableColumnBaseModel
    {
        private string _value;

        [DataMember]
        public DataTableColumnDataTypeEnum DataType { get; set; }

        [DataMember]
        public DateFormatEnum DateFormat { get; set; }

        [DataMember]
        public string MetadataField { get; set; } = string.Empty;

        public string RequiredFeatures { get; set; }

        [DataMember]
        public int Precision { get; set; } = 2;

        /// <summary>
        /// Value is stored raw and passed through ToCamelCase on each read; DataListModel.Shape
        /// joins these converted values.
        /// </summary>
        [DataMember]
        public string Value { get { return _value.ToCamelCase(); } set { _value = value; } }
    }
}
