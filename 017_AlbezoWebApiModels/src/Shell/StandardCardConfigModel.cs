using System.Linq;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Card of labelled fields (Rows), with optional card actions and nested child cards.
    /// </summary>
    [DataContract]
    public class StandardCardConfigModel : CardConfigModel, ILabel
    {
        [DataMember]
        public ActionConfigModel[] Actions { get; set; }

        [DataMember]
        public override CardType CardType { get; } = CardType.Standard;

        [DataMember]
        public StandardCardConfigModel[] Children { get; set; }

        [DataMember]
        public bool? Minimized { get; set; }

        [DataMember]
        public StandardCardFieldConfigModel[] Rows { get; set; }

        [DataMember]
        public string UdfSectionId { get; set; }

        #region ILabel

        [DataMember]
        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }

        #endregion ILabel

        #region Labels

        public override System.Collections.Generic.IEnumerable<ILabel> Labels
        {
            get
            {
                // The card, its fields with their actions and table headers, the card actions
                // with their children, then the labels of every child card.
                var result = new System.Collections.Generic.List<ILabel>(new[] { this });
                if (Rows != null)
                {
                    result.AddRange(Rows);
                    result.AddRange(Rows.Where(x => x.Action != null).Select(x => x.Action));
                    var headers = Rows.Where(x => x.DataTable?.Headers != null).SelectMany(x => x.DataTable.Headers).ToList();
                    result.AddRange(headers);
                    result.AddRange(headers.Where(x => x.Action != null).Select(x => x.Action));
                }

                if (Actions != null)
                {
                    result.AddRange(Actions);
                    result.AddRange(Actions.Where(x => x.Children != null).SelectMany(x => x.Children));
                }

                // Only labels with a LabelConfig are returned; child cards filter their own.
                return result.Where(x => x.LabelConfig != null)
                             .Concat(Children?.SelectMany(x => x.Labels) ?? Enumerable.Empty<ILabel>());
            }
        }

        #endregion Labels
    }
}
