/*
 * Looks up one project's id and name by id, skipping rows whose Deleted flag is set, through
 * Dapper on a connection from the injected IConnectionProvider. The read runs inside a transaction
 * scope opened with Suppress, so it does not enlist in any transaction the caller already has
 * open. When no row matches, QueryFirstOrDefault returns the tuple's default value instead of
 * throwing.
 */
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Messaging;
using Dapper;
using System;
using System.Data;

namespace Albezo.BusinessServices.Repositories.ProjectPlanning
{
    public class ProjectPlanningSavingListenersRepository : IProjectPlanningSavingListenersRepository, IPublisherRepository
    {
        #region Private Fields

        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// WITH (NOLOCK) lets the lookup read uncommitted rows instead of waiting on locks held by
        /// writers.
        /// </summary>
        private const string GetQuery = @"
            SELECT p.ProjectId, p.Name
            FROM Project p WITH (NOLOCK)
            WHERE p.Deleted = 0x0 AND p.ProjectId = @ProjectId;";
        #endregion
        #region Constructors

        public ProjectPlanningSavingListenersRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        #endregion        

        #region Get
        /// <summary>
        /// Dapper fills a value tuple by column position, so ProjectId must stay first and Name
        /// second in GetQuery.
        /// </summary>
        public (Guid ProjectId, string Name) Get(Guid ProjectId)
        {
            #region Params
            var param = new
            {
                ProjectId,
            };
            #endregion

            #region Definitions
            using (var scope = _connectionProvider.CreateTransactionScope(System.Transactions.TransactionScopeOption.Suppress, System.Transactions.TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    var data =
                        connection.QueryFirstOrDefault<(Guid ProjectId, string Name)>(
                            GetQuery, param
                            , commandType: CommandType.Text
                            );
                    return data;
                }
            }
            #endregion
        }
        #endregion
               
    }
}
