using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.Repositories;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// Data access for knowledge management subcategories, either for one category or across all of
    /// them.
    /// </summary>
    public interface IKmSubcategoryRepository
    {
        /// <summary>
        /// Gets a data structure of Knowledge Manangement sub category with a given category ID.
        /// </summary>
        IEnumerable<KmSubcategory> Get(IExecutionContext executionContext, Guid categoryId);

        /// <summary>
        /// Gets a data structure of all Knowledge Management sub categories.
        /// </summary>
        IEnumerable<KmSubcategory> GetAll(IExecutionContext executionContext);
    }
}
