/*
 * Stores, reads and deletes API token records in the Tokens table through Dapper, using
 * connections from the injected IConnectionProvider. Each method opens and disposes its own
 * connection inside a transaction scope created with Suppress, so its statement runs outside any
 * ambient transaction the caller holds. Async flow is enabled on that scope so it stays in effect
 * across awaits. Reads join Tokens to Resources so each AuthToken carries its creator's id and
 * full name. The token string column is never selected, so AuthToken.Token is left unset on every
 * returned item.
 */
namespace Albezo.CommonServices.Tokens
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Threading.Tasks;
    using System.Linq;
    using System.Transactions;

    using Albezo.CommonServices.Framework;
    using Albezo.CommonServices.WebApi.TokenManager;
    using Albezo.WebApi.Models;

    using Dapper;

    /// <summary>
    /// Repository class that handle token
    /// </summary>
    public class TokensRepository : ITokensRepository
    {
        #region Private Constants

        private const string DeleteQuery =
            "DELETE FROM [dbo].[Tokens] WHERE TokenId = @TokenId;";

        /// <summary>
        /// The inner join drops any token whose CreatedBy has no matching Resources row, so looking
        /// up such a token yields null. NOLOCK lets the read see uncommitted rows.
        /// </summary>
        private const string GetByTokenIdQuery =
            @"SELECT t.TokenId, 
       t.Scheme, 
       t.Description,
       t.ExpiresOn, 
       t.CreatedOn,
       t.LastAccessedOn,
       r.ResourceId AS CreatedById, 
       r.FullName AS CreatedByName
FROM Tokens t WITH(NOLOCK)
     INNER JOIN Resources r WITH(NOLOCK) ON r.ResourceId = t.CreatedBy
WHERE t.TokenId = @TokenId;";

        /// <summary>
        /// Same projection as the single-token query but across all rows, earliest expiry first.
        /// </summary>
        private const string GetQuery =
            @"SELECT t.TokenId, 
       t.Scheme, 
       t.Description,
       t.ExpiresOn, 
       t.CreatedOn,
       t.LastAccessedOn,
       r.ResourceId AS CreatedById, 
       r.FullName AS CreatedByName
FROM Tokens t WITH(NOLOCK)
     INNER JOIN Resources r WITH(NOLOCK) ON r.ResourceId = t.CreatedBy
ORDER BY ExpiresOn;";

        /// <summary>
        /// LastAccessedOn is not inserted, so a new token starts with null there until UpdateAsync
        /// stamps it.
        /// </summary>
        private const string InsertQuery =
            @"INSERT INTO [dbo].[Tokens]
([TokenId],  
 [Scheme], 
 [Description],
 [ExpiresOn],  
 [CreatedOn], 
 [CreatedBy]
)
VALUES
(@TokenId,  
 @Scheme, 
 @Description,
 @ExpiresOn,  
 @CreatedOn, 
 @CreatedBy
);";

        /// <summary>
        /// The access time comes from the database server clock in UTC, not from the caller, and
        /// nothing else on the row changes.
        /// </summary>
        private const string UpdateQuery = "UPDATE [dbo].[Tokens] SET LastAccessedOn = GETUTCDATE()  WHERE TokenId = @TokenId;";

        #endregion

        #region Private Members

        /// <summary>
        /// Every method uses this provider for both its transaction scope and its connection.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        public TokensRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Add a new token into the database
        /// </summary>
        public void Add(
            Guid tokenId,
            TokenSchemes scheme,
            Guid createdBy,
            DateTime createdOn,
            DateTime expiresOn,
            string description = null)
        {
            #region Sanity Checks

            // The empty Guid is rejected because it cannot identify a token; description alone may
            // be null.
            if (tokenId == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(tokenId));
            }

            // Catches values such as (TokenSchemes)99, which a cast allows but the enum does not
            // define.
            if (!Enum.IsDefined(typeof(TokenSchemes), scheme))
            {
                throw new InvalidEnumArgumentException(nameof(scheme), (int)scheme, typeof(TokenSchemes));
            }

            if (createdBy == default(Guid))
            {
                throw new ArgumentOutOfRangeException(nameof(createdBy));
            }

            #endregion

            using (_connectionProvider.CreateTransactionScope(
                TransactionScopeOption.Suppress,
                TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // Member names become parameter names, and SQL Server matches @TokenId to tokenId
                // without regard to case.
                var param = new { tokenId, scheme, description, expiresOn, createdOn, createdBy };

                connection.Execute(InsertQuery, param);
            }
        }

        /// <summary>
        /// Delete specif token
        /// </summary>
        public bool Delete(Guid tokenId)
        {
            using (_connectionProvider.CreateTransactionScope(
                TransactionScopeOption.Suppress,
                TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                var param = new { tokenId };

                var result = connection.Execute(DeleteQuery, param);

                // Returns false rather than throwing when no row had that id.
                return result > 0;
            }
        }

        /// <summary>
        /// Return all tokens.
        /// </summary>
        public IEnumerable<AuthToken> Get(IExecutionContext executionContext)
        {
            // Null is rejected before any connection is opened.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            using (_connectionProvider.CreateTransactionScope(
                TransactionScopeOption.Suppress,
                TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                var results = connection.Query<AuthToken>(GetQuery);

                // ToList loads every row before the using block disposes the connection.
                return results.ToList();
            }
        }

        /// <summary>
        /// Return all tokens. (Asynchronous)
        /// </summary>
        public async Task<IEnumerable<AuthToken>> GetAsync(IExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            using (_connectionProvider.CreateTransactionScope(
                TransactionScopeOption.Suppress,
                TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // The list is built while the connection is still open, for the same reason as in
                // the synchronous version.
                var results = await connection.QueryAsync<AuthToken>(GetQuery).ConfigureAwait(false);
                return results.ToList();
            }
        }

        /// <summary>
        /// Get the token with the given id
        /// </summary>
        public Task<AuthToken> GetAsync(Guid tokenId)
        {
            // Runs the lookup on a thread-pool thread; QueryFirstOrDefaultAsync gives null when no
            // row matches.
            return Task.Run(
                async () =>
                    {
                        using (_connectionProvider.CreateTransactionScope(
                            TransactionScopeOption.Suppress,
                            TransactionScopeAsyncFlowOption.Enabled))
                        using (var connection = _connectionProvider.GetConnection())
                        {
                            var param = new { tokenId };

                            return await connection.QueryFirstOrDefaultAsync<AuthToken>(
                                GetByTokenIdQuery,
                                param).ConfigureAwait(false);
                        }
                    });
        }

        /// <summary>
        /// Update the token.
        /// </summary>
        public Task UpdateAsync(TokenModel token)
        {
            // This check runs synchronously, so a null argument throws before any Task is
            // returned.
            if (token == null)
            {
                throw new ArgumentNullException(nameof(token));
            }

            return Task.Run(
                async () =>
                    {
                        using (_connectionProvider.CreateTransactionScope(
                            TransactionScopeOption.Suppress,
                            TransactionScopeAsyncFlowOption.Enabled))
                        using (var connection = _connectionProvider.GetConnection())
                        {
                            // Dapper binds @TokenId from the model's TokenId property. The
                            // affected-row count is produced but exposed only as a plain Task, so
                            // callers cannot tell whether any row matched.
                            return await connection.ExecuteAsync(UpdateQuery, token).ConfigureAwait(false);
                        }
                    });
        }

        #endregion
    }
}
