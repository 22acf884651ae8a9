/*
 * Generic add, get, update and delete contract over a replaceable Repository. T must derive from
 * WebEntityBase<TId> and implement IEntity<TId>, and an optional TFilter is passed to Get, GetById
 * and Update.
 */
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories;

namespace Albezo.BusinessServices.WebEntities
{
    public interface IWebEntityService<T, TId, TFilter>
        where T : WebEntityBase<TId>, IEntity<TId>
        where TFilter : WebEntityFilterBase
    {
        IWebEntityRepository<T, TId, TFilter> Repository { get; set; }

        void Add(T entity);

        void Delete(T entity);

        IEnumerable<T> Get(TFilter filter = null);

        IEnumerable<T> GetById(TId[] id, TFilter filter = null);

        T Update(T updated, T current = null, TFilter filter = null);
    }
}
