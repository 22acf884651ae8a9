/*
 * Returns criteria members with their daily capacity from the FT_GetCriteriaMembers table
 * function. Both GetAsync overloads go through QueryAsync, which opens its own transaction scope
 * and connection on each call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
	/// <inheritdoc />
	public class CriteriaMembersRepository : ICriteriaMembersRepository
	{
		private const string Query =
			@"SELECT f.ResourceId, f.DailyCapacity FROM [WorkforcePlanning].[FT_GetCriteriaMembers](@ResourceManagerId) f;";

		private readonly Albezo.CommonServices.Framework.IConnectionProvider _connectionProvider;

		/// <summary>
		///     Constructor for the <see cref="CriteriaMembersRepository" /> class.
		/// </summary>
		public CriteriaMembersRepository(Albezo.CommonServices.Framework.IConnectionProvider connectionProvider)
		{
			_connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
		}

		/// <inheritdoc />
		public async Task<IEnumerable<CriteriaMember>> GetAsync()
		{
			// A null ResourceManagerId is passed to the function to get members for every resource
			// manager.
			return await QueryAsync(new { ResourceManagerId = default(Guid?) });
		}

		/// <inheritdoc />
		public async Task<IEnumerable<CriteriaMember>> GetAsync(Guid resourceManagerId)
		{
			// Guid.Empty returns an empty sequence without any database call.
			return resourceManagerId == default
				? Enumerable.Empty<CriteriaMember>()
				: await QueryAsync(new { ResourceManagerId = resourceManagerId });
		}

		private async Task<IEnumerable<CriteriaMember>> QueryAsync(object parameters)
		{
			using (_connectionProvider.CreateTransactionScope())
			using (var connection = _connectionProvider.GetConnection())
			{
				// Dapper buffers rows by default, so the sequence is fully read before the
				// connection and scope close.
				return await connection.QueryAsync<CriteriaMember>(Query, parameters);
			}
		}
	}
}
