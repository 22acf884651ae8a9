/*
 * Returns knowledge-management categories by checking the execution context and handing it to the
 * category repository, whose result is passed back unchanged.
 */
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    public class KmCategoryEntity : IKmCategoryEntity
    {
        private readonly IKmCategoryRepository _kmCategoryRepository;

        public KmCategoryEntity(IKmCategoryRepository kmCategoryRepository)
        {
            _kmCategoryRepository = kmCategoryRepository ?? throw new System.ArgumentNullException(nameof(kmCategoryRepository));
        }

        /// <summary>
        /// A null context throws before the repository is called.
        /// </summary>
        public IEnumerable<KmCategory> Get(IExecutionContext context)
        {
            context.ArgumentIsNotNull(nameof(context));

            return _kmCategoryRepository.Get(context);
        }
    }
}
