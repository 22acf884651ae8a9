/*
 * Maps an entity type to its concrete repository: GetRepository compares typeof(T) with each known
 * entity type, builds the matching repository and casts it to the requested generic interface,
 * while any other type throws.
 */
using System;
using Albezo.BusinessServices.WebEntities;
using Albezo.BusinessServices.WebEntities.NonWorkingDay;
using Albezo.BusinessServices.WebEntities.PreferredResources;

namespace Albezo.BusinessServices.Repositories
{
    /// <summary>
    /// Factory class to instantiate repositories.
    /// </summary>
    public static class RepositoryFactory
    {
        /// <summary>
        /// Gets a repository for the given entity.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="TId"></typeparam>
        /// <typeparam name="TFilter"></typeparam>
        /// <returns>IWebEntityRepository&lt;T, TId, TFilter&gt;.</returns>
        /// <exception cref="NotImplementedException"></exception>
        public static IWebEntityRepository<T, TId, TFilter> GetRepository<T, TId, TFilter>()
            where T : class, IEntity<TId>
            where TFilter : WebEntityFilterBase
        {
            IWebEntityRepository<T, TId, TFilter> rtn;

            // Matching uses exact type equality, so a class derived from either entity type does
            // not match and reaches the throw.
            var type = typeof(T);

            if (type == typeof(NonWorkingDayEntity))
            {
                // The cast only succeeds if TId and TFilter agree with what the repository
                // implements; otherwise it throws InvalidCastException at runtime.
                rtn = (IWebEntityRepository<T, TId, TFilter>)new NonWorkingDay.NonWorkingDayRepository();
            }
            else if (type == typeof(PreferredResourcesEntity))
            {
                rtn = (IWebEntityRepository<T, TId, TFilter>)new PreferredResources.PreferredResourcesRepository();
            }
            else
            {
                // The message carries the full type name of the unsupported entity.
                throw new NotImplementedException(type.ToString());
            }

            return rtn;
        }
    }
}
