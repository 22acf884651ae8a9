/*
 * Declares token storage: adding a token with scheme, creator, creation and expiry times and an
 * optional description, deleting by id with a bool result, listing per execution context
 * synchronously or asynchronously, fetching one by id, and updating.
 */
namespace Albezo.CommonServices.Tokens
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Framework;
    using WebApi.TokenManager;
    using Albezo.WebApi.Models;

    public interface ITokensRepository
    {
        void Add(Guid tokenId, TokenSchemes scheme, Guid createdBy, DateTime createdOn, DateTime expiresOn, string description = null);

        bool Delete(Guid tokenId);

        IEnumerable<AuthToken> Get(IExecutionContext executionContext);

        Task<IEnumerable<AuthToken>> GetAsync(IExecutionContext executionContext);

        Task<AuthToken> GetAsync(Guid tokenId);

        Task UpdateAsync(TokenModel token);
    }
}
