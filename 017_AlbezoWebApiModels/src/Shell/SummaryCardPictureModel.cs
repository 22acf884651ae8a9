using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Picture shown on the summary card, read from FieldName.
    /// </summary>
    [DataContract]
    public class SummaryCardPictureModel : BaseModel
    {
        [DataMember]
        public string FieldName { get; set; }

        [DataMember]
        public FieldTypeEnum FieldType { get; set; }
    }
}
