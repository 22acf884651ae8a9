/*
 * Deletes every worksheet session item row for one resource ID with a single Dapper DELETE, on a
 * connection taken from the injected provider for each call.
 */
namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Dapper;
    using System;

    public class SessionManagerRepository : ISessionManagerRepository
    {
        /// <summary>
        /// ResourceId is bound as a parameter, so the ID is never spliced into the SQL text.
        /// </summary>
        const string DeleteSessionItems = @"DELETE [dbo].[ResourceSchedulingWorksheetSessionItems]
WHERE ResourceId = @ResourceId;";

        readonly IConnectionProvider _connectionProvider;

        public SessionManagerRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            _connectionProvider = connectionProvider;
        }

        public void Delete(Guid resourceId)
        {
            // The using block disposes the connection once the delete has run.
            using (var connection = _connectionProvider.GetConnection())
            {
                connection.Execute(DeleteSessionItems, new { ResourceId = resourceId });
            }
        }
    }
}
