using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.Repositories;
using System.Collections.Generic;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// Data access for knowledge management categories, scoped by the execution context passed to
    /// each call.
    /// </summary>
    public interface IKmCategoryRepository
    {
        /// <summary>
        /// Returns a data structure of category records. The return item will include all category property fields.
        /// </summary>
        IEnumerable<KmCategory> Get(IExecutionContext executionContext);
    }
}
