using System.Linq;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Header card of a profile: an optional picture and rows of summary items.
    /// </summary>
    [DataContract]
    public class SummaryCardConfigModel : CardConfigModel
    {
        [DataMember]
        public override CardType CardType { get; } = CardType.Summary;

        [DataMember]
        public SummaryCardPictureModel Picture { get; set; }

        [DataMember]
        public SummaryCardRowModel[] Rows { get; set; }

        #region Labels

        /// <summary>
        /// Summary items are not ILabel: the caption provider resolves them through their own
        /// LabelConfigs, so the card adds none here.
        /// </summary>
        public override System.Collections.Generic.IEnumerable<ILabel> Labels => Enumerable.Empty<ILabel>();

        #endregion Labels
    }
}
