using System.Collections.Generic;

namespace Albezo.CommonServices.Cognos.OData
{
    /// <summary>
    /// A saved data set of the report server as the fetcher reads it: its store id, name, search
    /// path, report specification and the folders above it.
    /// </summary>
    public class DataSet
    {
        public IEnumerable<Ancestor> Ancestors { get; set; }

        public string Id { get; set; }

        public string Name { get; set; }

        public string Path { get; set; }

        public string Specification { get; set; }
    }
}
