using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// One row of the summary card.
    /// </summary>
    [DataContract]
    public class SummaryCardRowModel : BaseModel
    {
        [DataMember]
        public SummaryCardItemModel[] Items { get; set; }
    }
}
