using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.Repositories;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.KnowledgeManagement
{
   /// <summary>
   /// Entity level access to knowledge management subcategories.
   /// </summary>
   public interface IKmSubcategoryEntity
    {
        /// <summary>
        /// Gets a collection of subcategories matching the supplied category ID.
        /// </summary>
        IEnumerable<KmSubcategory> Get(IExecutionContext context, Guid categoryId);

        /// <summary>
        /// Gets a list of all subcategories.
        /// </summary>
        IEnumerable<KmSubcategory> GetAll(IExecutionContext context);
    }
}
