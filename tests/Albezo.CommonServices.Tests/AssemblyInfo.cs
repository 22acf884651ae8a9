using System.Collections.Generic;
using System.Linq;
using Xunit;
using Xunit.Abstractions;

// The business objects share CSLA's global context and the configuration of the process.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
[assembly: TestCollectionOrderer("Albezo.CommonServices.Tests.MetadataRulesLast", "Albezo.CommonServices.Tests")]

namespace Albezo.CommonServices.Tests
{
    /// <summary>
    /// Runs the metadata rules last. They read their rule URI through System.Web's query-string
    /// parser, which under Mono switches the configuration system to the web one; in the runner's
    /// test AppDomain that one holds only machine.config, so the appSettings of this assembly are
    /// gone for the tests after it. (A program's own AppDomain or an ASP.NET host keeps them.)
    /// </summary>
    public class MetadataRulesLast : ITestCollectionOrderer
    {
        public IEnumerable<ITestCollection> OrderTestCollections(IEnumerable<ITestCollection> testCollections)
        {
            return testCollections.OrderBy(c => c.DisplayName.Contains(nameof(MetadataRulesTests)) ? 1 : 0).ThenBy(c => c.DisplayName);
        }
    }
}
