using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// Entity level access to knowledge management custom field metadata and options.
    /// </summary>
    public interface IKmCustomFieldUtility
    {
        /// <summary>
        /// The name is spelled GetMedatata, so callers and implementations must use that exact
        /// spelling.
        /// </summary>
        IEnumerable<KmCustomFieldMetadata> GetMedatata(IExecutionContext context);

        /// <summary>
        /// Returns a collection of KM custom field options.
        /// </summary>
        /// <returns>The custom field options.</returns>
        IEnumerable<KmCustomFieldOption> GetOptions(IExecutionContext context, string id);
    }
}
