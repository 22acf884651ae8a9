/*
 * Removes profile and list-view configuration elements whose required features the current
 * resource does not have. Each public Filter edits the model it is given in place and returns it.
 * Every element goes through one check: an element that implements IFeature and has a non-blank
 * RequiredFeatures value is kept only when CPFeatures.CheckFeatures passes for
 * executionContext.ResourceId. For profiles, card visibility is decided first, and only the
 * standard cards that remain have their actions and table headers and footers filtered.
 */
using System.Collections.Generic;
using System.Linq;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.Shell
{
    public class FeatureAccessProvider : IFeatureAccessProvider
    {
        /// <summary>
        /// Returns null unless Cards holds exactly two groups. The summary can end up null, and the
        /// returned object is the same root instance.
        /// </summary>
        public ProfileConfigurationModel Filter(IExecutionContext executionContext, ProfileConfigurationModel root)
        {
            if (root.Cards == null || root.Cards.Length != 2)
            {
                return null;
            }

            // The cards have to be filtered first, because this returns only the standard cards
            // that survived, so hidden cards never get their actions or tables processed.
            var standardCards = ValidateCardAccessibility(executionContext, root);
            ValidateCardSummaryAccessibility(executionContext, root);

            foreach (var standardCard in standardCards)
            {
                ValidateCardActionAccessibility(executionContext, standardCard);
                if (standardCard.Rows.Any())
                {
                    ValidateTableColumnsAccessibility(executionContext, standardCard);
                }
            }

            return root;
        }

        public ListViewConfigurationModel Filter(IExecutionContext executionContext, ListViewConfigurationModel root)
        {
            // With no card there is nothing to filter, so root is returned unchanged.
            if (root.Card == null)
            {
                return root;
            }

            ValidateCardAccessibility(executionContext, root);
            // The card may have just been set to null by the feature check, so it is tested again.
            if (root.Card != null)
            {
                ValidateCardActionAccessibility(executionContext, root.Card);
            }

            return root;
        }

        private static IEnumerable<object> FilterRequiredFeatures(IExecutionContext executionContext, object[] data)
        {
            // Null and empty arrays are returned as they are. Otherwise the result is a lazy
            // sequence, evaluated only when the caller calls ToArray. Null elements are dropped,
            // because the single-object overload maps null to null.
            if (data == null || !data.Any())
            {
                return data;
            }

            return data.Where(x => FilterRequiredFeatures(executionContext, x) != null);
        }

        /// <summary>
        /// Returns null when the element must be removed and returns the element itself when it is
        /// kept. Objects that do not implement IFeature, and features with blank RequiredFeatures,
        /// are always kept.
        /// </summary>
        private static object FilterRequiredFeatures(IExecutionContext executionContext, object data)
        {
            if (data == null)
            {
                return null;
            }

            if (!(data is IFeature feature))
            {
                return data;
            }

            if (!string.IsNullOrWhiteSpace(feature.RequiredFeatures) && !CPFeatures.CheckFeatures(executionContext.ResourceId, feature.RequiredFeatures))
            {
                return null;
            }

            return data;
        }

        private static List<StandardCardConfigModel> ValidateCardAccessibility(IExecutionContext executionContext, ProfileConfigurationModel root)
        {
            var standardCards = new List<StandardCardConfigModel>();
            // An empty group is left untouched. A non-empty group is replaced with a new array
            // that holds only the cards that passed.
            if (root.Cards[0].Any())
            {
                root.Cards[0] = FilterRequiredFeatures(executionContext, root.Cards[0]).Cast<CardConfigModel>().ToArray();
                // The exact-type comparison collects only cards whose runtime type is
                // StandardCardConfigModel, so instances of derived types are not processed
                // further. Cards from group 0 come before cards from group 1.
                standardCards.AddRange(root.Cards[0].Where(x => x.GetType() == typeof(StandardCardConfigModel)).Select(x => (StandardCardConfigModel)x));
            }

            if (root.Cards[1].Any())
            {
                root.Cards[1] = FilterRequiredFeatures(executionContext, root.Cards[1]).Cast<CardConfigModel>().ToArray();
                standardCards.AddRange(root.Cards[1].Where(x => x.GetType() == typeof(StandardCardConfigModel)).Select(x => (StandardCardConfigModel)x));
            }

            return standardCards;
        }

        private static void ValidateCardAccessibility(IExecutionContext executionContext, ListViewConfigurationModel root)
        {
            if (root.Card == null)
            {
                return;
            }

            // The `as` cast leaves Card null when the feature check rejects it.
            root.Card = FilterRequiredFeatures(executionContext, root.Card) as ListViewCardConfigModel;
        }

        private static void ValidateCardActionAccessibility(IExecutionContext executionContext, StandardCardConfigModel standardCard)
        {
            if (standardCard.Actions == null || !standardCard.Actions.Any())
            {
                return;
            }

            // An action is kept if it has no link, if its link's RequiredFeatures is null or
            // empty, or if the link passes the feature check. A whitespace-only value reaches the
            // check, and the check keeps it because it is blank.
            standardCard.Actions = standardCard.Actions.Where(x => x.Link == null ||
                                                                   string.IsNullOrEmpty(x.Link.RequiredFeatures) ||
                                                                   (!string.IsNullOrEmpty(x.Link.RequiredFeatures) &&
                                                                    FilterRequiredFeatures(executionContext, x.Link) != null)).ToArray();
        }

        private static void ValidateCardActionAccessibility(IExecutionContext executionContext, ListViewCardConfigModel card)
        {
            if (card == null || card.Actions == null || !card.Actions.Any())
            {
                return;
            }

            card.Actions = card.Actions.Where(x => x.Link == null ||
                                                   string.IsNullOrEmpty(x.Link.RequiredFeatures) ||
                                                   (!string.IsNullOrEmpty(x.Link.RequiredFeatures) &&
                                                    FilterRequiredFeatures(executionContext, x.Link) != null)).ToArray();
        }

        private static void ValidateCardSummaryAccessibility(IExecutionContext executionContext, ProfileConfigurationModel root)
        {
            // The summary becomes null when its required features are not met. If the summary was
            // null already, it stays null.
            root.Summary = FilterRequiredFeatures(executionContext, root.Summary) as SummaryCardConfigModel;
        }

        private static void ValidateTableColumnsAccessibility(IExecutionContext executionContext, StandardCardConfigModel standardCard)
        {
            // Only tables that have at least one header with non-null RequiredFeatures are
            // rebuilt. Tables without such a header keep their original array.
            var tableWithHeader = standardCard.Rows.Where(x => x.DataTable?.Headers != null && x.DataTable.Headers.Any(y => y.RequiredFeatures != null)).Select(x => x.DataTable);
            foreach (var dataTable in tableWithHeader)
            {
                dataTable.Headers = FilterRequiredFeatures(executionContext, dataTable.Headers).Cast<DataTableHeaderModel>().ToArray();
            }

            var tableWithFooter = standardCard.Rows.Where(x => x.DataTable?.Footers != null && x.DataTable.Footers.Any(y => y.RequiredFeatures != null)).Select(x => x.DataTable);
            foreach (var dataTable in tableWithFooter)
            {
                // Footers use the same rule as headers. Footers that do not implement IFeature
                // always pass.
                dataTable.Footers = FilterRequiredFeatures(executionContext, dataTable.Footers).Cast<DataTableFooterModel>().ToArray();
            }
        }
    }
}
