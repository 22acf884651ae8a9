/*
 * Groups a report data set's id, name, path, query name, data items and ancestors in a struct of
 * public fields; a copied struct still shares the same list and sequence references.
 */
using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// Metadata of a report data set
    /// </summary>
    [CLSCompliant(false)]
    public struct DataSetMetadata
    {
        public IList<DataSetDataItem> DataItems;

        public string QueryName;

        public string Id;

        public string Path;

        public string Name;

        public IEnumerable<Ancestor> Ancestors;
    }
}
