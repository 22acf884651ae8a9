/*
 * Declares one operation that returns a sequence of KmCategory records for a given execution
 * context.
 */
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.Repositories;
using System.Collections.Generic;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    public interface IKmCategoryEntity
    {
        IEnumerable<KmCategory> Get(IExecutionContext context);
    }
}
