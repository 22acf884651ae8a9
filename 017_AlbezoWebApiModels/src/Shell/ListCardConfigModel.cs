/*
 * Configuration for a list card: a row template of cells, an optional action, primary and
 * secondary filter resolvers, and optional minimized and show-all flags. Labels gathers the card,
 * its cells and its action.
 */
using System.Linq;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    public class ListCardConfigModel : CardConfigModel, ILabel
    {
        [DataMember]
        public ActionConfigModel Action { get; set; }

        public override CardType CardType { get; }

        [DataMember]
        public ListCardItemConfigModel Item { get; set; }

        [DataMember]
        public bool? Minimized { get; set; }

        [DataMember]
        public string PrimaryFilterResolver { get; set; }

        [DataMember]
        public string SecondaryFilterResolver { get; set; }

        [DataMember]
        public bool? ShowAll { get; set; }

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
                // Starts with the card, then every cell with the rows flattened in order. A null
                // Item adds no cells, but an Item whose Cells is null throws. Example: rows [a,b]
                // and [c] give this, a, b, c.
                var result = new System.Collections.Generic.List<ILabel>(new[] { this }.Concat<ILabel>(Item?.Cells.SelectMany(x => x) ?? Enumerable.Empty<ListCardCellConfigModel>()));

                // The action is added last, and only when it is set.
                if (Action != null)
                {
                    result.Add(Action);
                }

                // Keeps only entries that have a LabelConfig; the filter runs lazily each time the
                // result is enumerated.
                return result.Where(x => x.LabelConfig != null);
            }
        }

        #endregion Labels
    }
}
