/*
 * Counts the non-deleted LogReport rows addressed to each resource through GoesTo, giving reminder
 * rows only for resources that have notifications enabled and are not deleted.
 * PopulateNotificationsAsync runs the fixed query on a fresh connection and returns the rows as a
 * list.
 */
namespace Albezo.BusinessServices.Repositories.ResourceReminder
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Albezo.BusinessServices.WebEntities.ResourceReminder;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Represents a requested resource changes failed repository.
    /// </summary>
    public class RequestedResourceChangesFailedRepository : IResourceReminderRepository
    {
        /// <summary>
        /// GoesTo is aliased as ResourceId so the rows map onto the same notification DTO as the
        /// other reminder queries. Rows with a null GoesTo are excluded. For example, four live log
        /// rows for one resource give TotalRecords 4. DiscoveredOn is the server time when the
        /// query runs.
        /// </summary>
        private const string Query = @"
SELECT   lr.GoesTo AS ResourceId,
         Count(1) AS TotalRecords,
         GETDATE() AS DiscoveredOn
FROM     LogReport lr WITH (NOLOCK)
         INNER JOIN Resources r WITH (NOLOCK)
           ON r.ResourceId = lr.GoesTo
              AND r.EnableNotification = 0x1
              AND r.Deleted = 0x0
WHERE    lr.GoesTo IS NOT NULL 
         AND lr.Deleted = 0x0
GROUP BY lr.GoesTo
";

        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Initialize an instance of RequestedResourceChangesFailedRepository.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public RequestedResourceChangesFailedRepository(IConnectionProvider connectionProvider)
        {
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Gets the requested resource changes failed resource reminder notifications.
        /// </summary>
        /// <returns>The resource reminder notifications.</returns>
        public async Task<IEnumerable<ResourceReminderNotificationDTO>> PopulateNotificationsAsync()
        {
            // The connection is disposed after ToList has filled the rows.
            using (var connection = this._connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<ResourceReminderNotificationDTO>(sql: Query).ConfigureAwait(false)).ToList();
            }
        }
    }
}
