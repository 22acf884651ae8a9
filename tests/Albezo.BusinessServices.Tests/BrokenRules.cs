using System.Collections.Generic;
using System.Linq;
using Csla.Core;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>An entity's broken rules as a caller reads them: the messages, the properties, or both.</summary>
    internal static class BrokenRules
    {
        public static IEnumerable<string> Of(BusinessBase entity) =>
            entity.BrokenRulesCollection.Select(x => x.Description).ToList();

        public static IEnumerable<string> PropertiesOf(BusinessBase entity) =>
            entity.BrokenRulesCollection.Select(x => x.Property).Where(x => !string.IsNullOrEmpty(x)).Distinct().OrderBy(x => x).ToList();

        public static IEnumerable<string> WithPropertiesOf(BusinessBase entity) =>
            entity.BrokenRulesCollection.Select(x => x.Property + ":" + x.Description).ToList();
    }
}
