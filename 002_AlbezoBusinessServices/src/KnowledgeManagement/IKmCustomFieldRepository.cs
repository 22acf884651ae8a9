using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// Data access for knowledge management custom field definitions and their selectable options.
    /// </summary>
    public interface IKmCustomFieldRepository
    {
        /// <summary>
        /// Returns a parsed metadata model, the UDF Rule Enforcement content filtered for KM items and the configured custom fields.
        /// </summary>
        IEnumerable<KmCustomFieldMetadata> GetMetadata(IExecutionContext executionContext);

        /// <summary>
        /// Returns all configured options for a custom field.
        /// </summary>
        IEnumerable<KmCustomFieldOption> GetOptions(IExecutionContext executionContext, string id);
    }
}
