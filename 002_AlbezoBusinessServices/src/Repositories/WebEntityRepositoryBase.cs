using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.WebEntities;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories
{
    /// <summary>
    /// Repository for data access on Albezo Web entities.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <typeparam name="TId"></typeparam>
    /// <typeparam name="TFilter"></typeparam>
    public abstract class WebEntityRepositoryBase<T, TId, TFilter> : IWebEntityRepository<T, TId, TFilter>
        where T : class, IEntity<TId>
        where TFilter : WebEntityFilterBase
    {
        #region Public methods

        /// <summary>
        /// Gets the specified filter.
        /// </summary>
        /// <param name="filter">The filter.</param>
        /// <returns>A collection of T.</returns>
        public abstract IEnumerable<T> Get(TFilter filter = null);

        /// <summary>
        /// Gets by id.
        /// </summary>
        /// <param name="id">The identifier.</param>
        /// <param name="filter">The filter.</param>
        /// <returns>A collection of T.</returns>
        public abstract IEnumerable<T> GetById(TId[] id, TFilter filter = null);

        /// <summary>
        /// Adds the specified entity.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <returns>T.</returns>
        /// <exception cref="ArgumentNullException"></exception>
        public virtual T Add(T entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));

            // Returns the row as re-read from the database, not the passed-in instance, so
            // database-set values are included.
            return DatabaseOperation(entity, GetAddCommand);
        }

        /// <summary>
        /// Deletes the specified entity.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <exception cref="ArgumentNullException"></exception>
        public virtual void Delete(T entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));

            // Nothing is returned and no check is made that a row was actually removed.
            DatabaseOperation(entity, GetDeleteCommand, false);
        }

        /// <summary>
        /// Updates the specified entity.
        /// </summary>
        /// <param name="updated">The entity.</param>
        /// <param name="current"></param>
        /// <param name="filter"></param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException"></exception>
        public virtual T Update(T updated, T current = null, TFilter filter = null)
        {
            // The null check reports the parameter as "entity", which matches the name used by
            // DatabaseOperation.
            updated.ArgumentIsNotNull("entity");
            return DatabaseOperation(updated, current, GetUpdateCommand, filter: filter);
        }

        #endregion

        #region Protected methods

        /// <summary>
        /// Gets the command that adds the specified entity.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <returns>The repository database command.</returns>
        protected abstract RepositoryDbCommand GetAddCommand(T entity);

        /// <summary>
        /// Gets the command that deletes the specified entity.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <returns>The repository database command.</returns>
        protected abstract RepositoryDbCommand GetDeleteCommand(T entity);

        /// <summary>
        /// Gets the command that updates the specified entity.
        /// </summary>
        /// <param name="uncommitted">The updated entity.</param>
        /// <param name="committed">The current entity.</param>
        /// <returns>The repository database command.</returns>
        protected abstract RepositoryDbCommand GetUpdateCommand(T uncommitted, T committed = null);

        /// <summary>
        /// Update path: when the command has no SQL and a read-back is wanted, nothing is executed
        /// and the committed entity is returned as is, so an update with no changes skips the
        /// database.
        /// </summary>
        protected T DatabaseOperation(T uncommitted, T committed, Func<T, T, RepositoryDbCommand> repositoryDbCommand, bool postValidation = true, TFilter filter = null)
        {
            uncommitted.ArgumentIsNotNull("entity");
            repositoryDbCommand.ArgumentIsNotNull(nameof(repositoryDbCommand));

            T result = null;

            var command = repositoryDbCommand.Invoke(uncommitted, committed);

            // If SQL is empty but postValidation is false, the empty command still goes to
            // Execute.
            if (string.IsNullOrWhiteSpace(command.Sql) && postValidation)
            {
                result = committed;
            }
            else
            {
                using (var connection = ConnectionFactory.GetConnection())
                {
                    connection.Execute(command.Sql, command.Parameters);
                }
            }

            if (postValidation)
            {
                // The filter is passed through so the read-back applies the same restrictions as
                // the caller's query; with a filter that excludes the row, a successful update
                // still ends in RecordNotFoundException.
                result = result ?? GetById(new[] { uncommitted.Id }, filter: filter).SingleOrDefault();

                // A null committed entity with empty SQL also falls through to the lookup here.
                return result ?? throw new CommonServices.BO.RecordNotFoundException();
            }

            return null;
        }

        protected IEnumerable<T> GetData(string sql, object parameters = null)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                // The result is built lazily while the connection is disposed on return, so
                // enumeration happens after the using block ends.
                return connection.Query(sql, parameters)
                    .Select(item => AutoMapper.MapDynamic<T>(item))
                    .Cast<T>();
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Performs a database operation by first generating an associated database particular command then applying it to
        /// remote storage.
        /// </summary>
        /// <param name="entity">Operation entity.</param>
        /// <param name="repositoryDbCommand">The repository database command.</param>
        /// <param name="postValidation">if set to <c>true</c> [post validation].</param>
        /// <returns>T.</returns>
        /// <exception cref="ArgumentNullException">
        /// entity
        /// or
        /// repositoryDbCommand
        /// </exception>
        /// <exception cref="RecordNotFoundException">No entity.</exception>
        private T DatabaseOperation(T entity, Func<T, RepositoryDbCommand> repositoryDbCommand,
            bool postValidation = true)
        {
            entity.ArgumentIsNotNull(nameof(entity));
            repositoryDbCommand.ArgumentIsNotNull(nameof(repositoryDbCommand));

            var command = repositoryDbCommand.Invoke(entity);

            // Execute database operation with specified command
            using (var connection = ConnectionFactory.GetConnection())
            {
                connection.Execute(command.Sql, command.Parameters);
            }

            // Delete turns this off, as the row is expected to be gone and the lookup would always
            // fail.
            if (!postValidation)
            {
                return null;
            }

            // Attempt post-operation look up (validation)
            var filter = default(TFilter);
            // The read-back uses no filter, so any row with this Id confirms the add;
            // SingleOrDefault throws if the Id matches more than one row.
            return GetById(new[] { entity.Id }, filter: filter).SingleOrDefault() ??
                   throw new CommonServices.BO.RecordNotFoundException();
        }

        #endregion
    }
}
