/*
 * Runs add, delete, update and read calls for one web entity type through a repository. The
 * constructor takes the repository from RepositoryFactory, and the Repository property lets a
 * caller swap it. Each write first validates the entity with IsSavable under the matching rule
 * set. If any rule breaks, the write returns without touching the repository and leaves the broken
 * rules on the entity; otherwise it runs the repository call inside a new UnitOfWork and commits
 * it.
 */
#region Albezo

using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Repositories;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;

#endregion

namespace Albezo.BusinessServices.WebEntities
{
    /// <summary>
    /// Helper service for interacting with web entities. Returns U-Repository.
    /// </summary>
    /// <typeparam name="T">Entity to get repository for.</typeparam>
    /// <typeparam name="TId">Type of entity's id.</typeparam>
    public class WebEntityService<T, TId, TFilter> : IWebEntityService<T, TId, TFilter>
        where T : WebEntityBase<TId>
        where TFilter : WebEntityFilterBase
    {
        private IWebEntityRepository<T, TId, TFilter> _repository; 

        public WebEntityService()
        {
            _repository = RepositoryFactory.GetRepository<T, TId, TFilter>();
        }

        public IWebEntityRepository<T, TId, TFilter> Repository
        {
            get => _repository;
            set => _repository = value;
        }

        public void Add(T entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));

            // A failed validation does not throw, so callers must check HasBrokenRules after Add
            // returns.
            if (!entity.IsSavable(EnumValidationRuleSets.Create))
            {
                return;
            }

            using (var unitOfWork = new UnitOfWork(true, false))
            {
                _repository.Add(entity);
                unitOfWork.Commit();
            }
        }

        public void Delete(T entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));

            if (!entity.IsSavable(EnumValidationRuleSets.Delete))
            {
                return;
            }

            using (var unitOfWork = new UnitOfWork(true, false))
            {
                _repository.Delete(entity);
                unitOfWork.Commit();
            }
        }

        public IEnumerable<T> Get(TFilter filter = null)
        {
            // ToList runs the repository query now, so the caller gets a finished list.
            return _repository.Get(filter).ToList();
        }

        public IEnumerable<T> GetById(TId[] id, TFilter filter = null)
        {
            return _repository.GetById(id, filter).ToList();
        }

        public T Update(T updated, T current = null, TFilter filter = null)
        {
            if (!updated.IsSavable(EnumValidationRuleSets.Update))
            {
                // On broken rules the same entity comes back, so the caller must check
                // HasBrokenRules to tell.
                return updated;
            }

            using (var unitOfWork = new UnitOfWork(true, false))
            {
                var returned = _repository.Update(updated, current, filter);
                unitOfWork.Commit();
                // Returns the repository's entity, not updated, after the commit.
                return returned;
            }
        }
    }
}
