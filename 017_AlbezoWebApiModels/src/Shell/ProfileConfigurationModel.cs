using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Layout of a profile page: Cards holds the main column at index 0 and the side column at
    /// index 1; Summary is the header card.
    /// </summary>
    [DataContract]
    public class ProfileConfigurationModel : BaseModel, ILabel
    {
        [DataMember]
        public CardConfigModel[][] Cards { get; set; }

        [DataMember]
        public SummaryCardConfigModel Summary { get; set; }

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
