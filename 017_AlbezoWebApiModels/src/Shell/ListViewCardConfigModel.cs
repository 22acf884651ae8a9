/*
 * Configuration for a list view card, whose CardType is always ListView: a data list field, a
 * filter, command actions and tabs. Labels walks these parts and returns every labelled object
 * that has a LabelConfig, so callers can resolve label text in one pass.
 */
using System.Linq;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class ListViewCardConfigModel : CardConfigModel, ILabel
    {
        [DataMember]
        public ActionConfigModel[] Actions { get; set; }

        [DataMember]
        public override CardType CardType { get; } = CardType.ListView;

        [DataMember]
        public ListViewCardFieldConfigModel Field { get; set; }

        [DataMember]
        public ListViewCardFilterConfigModel Filter { get; set; }

        [DataMember]
        public ActionConfigModel[] Tabs { get; set; }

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
            // Field must be set: reading Labels when Field is null throws before any label is
            // gathered. The result starts with the card itself.
            get
            {
                // List
                var result = new System.Collections.Generic.List<ILabel>(new[] { this });

                // List Field
                if (Field.DataList != null && Field.DataList.Headers != null)
                {
                    // Headers go in first, then all header actions, then all legends, then all
                    // cell actions, each group in header order. Example: header h1 with actions a1
                    // and a2, and h2 with legend g1, gives h1, h2, a1, a2, g1.
                    result.AddRange(Field.DataList.Headers);
                    result.AddRange(Field.DataList.Headers.Where(x => x.Actions != null && x.Actions.Length > 0).SelectMany(x => x.Actions));
                    result.AddRange(Field.DataList.Headers.Where(x => x.Legends != null && x.Legends.Length > 0).SelectMany(x => x.Legends));
                    result.AddRange(Field.DataList.Headers.Where(x => x.CellActions != null && x.CellActions.Length > 0).SelectMany(x => x.CellActions));
                }

                // Card Commands
                if (Actions != null && Actions.Any())
                {
                    result.AddRange(Actions);
                    // Adds only the direct children of each action; deeper descendants are not
                    // collected.
                    result.AddRange(Actions.Where(x => x.Children != null && x.Children.Length > 0).SelectMany(x => x.Children));
                }

                // Filters
                if (Filter?.Items != null && Filter.Items.Any())
                {
                    // The null-conditional check lets Filter itself be null here, unlike Field
                    // above.
                    result.AddRange(Filter.Items);
                }

                // Tabs
                if (Tabs != null && Tabs.Any())
                {
                    result.AddRange(Tabs);
                }

                // Drops entries with no LabelConfig, lazily; an object reached through two paths
                // stays in twice.
                return result.Where(x => x.LabelConfig != null);
            }
        }

        #endregion Labels
    }
}
