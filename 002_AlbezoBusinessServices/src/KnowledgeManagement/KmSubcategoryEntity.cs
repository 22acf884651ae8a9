using System;
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// A class to retreive knowledge management subcategories
    /// </summary>
    public class KmSubcategoryEntity : IKmSubcategoryEntity
	{
		/// <summary>
		/// Every read is delegated to this repository; this class adds argument checks only.
		/// </summary>
		private readonly IKmSubcategoryRepository _kmSubcategoryRepository;

		/// <summary>
		/// Class Constructor
		/// </summary>
		/// <param name="kmSubcategoryRepository"></param>
		public KmSubcategoryEntity(IKmSubcategoryRepository kmSubcategoryRepository)
		{
			_kmSubcategoryRepository = kmSubcategoryRepository ?? throw new ArgumentNullException("kmSubcategoryRepository");
		}

		/// <summary>
		/// Returns all subcategories not within an subscription and then all subcategories in user's subscriptions.
		/// </summary>
		public IEnumerable<KmSubcategory> Get(Albezo.CommonServices.Framework.IExecutionContext context, Guid categoryId)
        {
            // Only the context is checked; categoryId is a value type and an empty Guid is passed
            // on as is.
            context.ArgumentIsNotNull(nameof(context));

            return _kmSubcategoryRepository.Get(context, categoryId);
        }

        /// <summary>
        /// Returns all subcategories not within an subscription and then all subcategories in user's subscriptions.
        /// </summary>
        public IEnumerable<KmSubcategory> GetAll(Albezo.CommonServices.Framework.IExecutionContext context)
        {
            // A null context throws here, so the repository never sees one.
            context.ArgumentIsNotNull(nameof(context));

            return _kmSubcategoryRepository.GetAll(context);
        }
    }
}
