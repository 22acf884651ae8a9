/*
 * Generic add, read, update and delete contract for class entities of type T keyed by TId, where
 * reads and updates may be narrowed by an optional TFilter derived from WebEntityFilterBase, and
 * Update may also receive the current entity.
 */
namespace Albezo.BusinessServices.Repositories
{
    using System.Collections.Generic;

    using Albezo.BusinessServices.WebEntities;

    public interface IWebEntityRepository<T, TId, TFilter>
         where T : class, IEntity<TId>
         where TFilter : WebEntityFilterBase
    {
        T Add(T entity);

        void Delete(T entity);

        IEnumerable<T> Get(TFilter filter = null);

        IEnumerable<T> GetById(TId[] id, TFilter filter = null);

        T Update(T updated, T current = null, TFilter filter = null);
    }
}
