/*
 * Finds, for one resource, the workgroups it manages and the current members of those workgroups,
 * and caches the result per resource identifier. Get first checks an in-memory dictionary. On a
 * miss it runs one SQL query that returns both kinds of rows, tagged by a Type column, and sorts
 * them into two lists. It then stores the result and returns it. Nothing in this class removes
 * cached entries, so an instance keeps returning its first answer for each resource.
 */
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Dapper;
using System;
using System.Collections.Concurrent;
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Represents a repository for retrieving resource manager information for a given resource.
    /// </summary>
    /// <seealso cref="Albezo.BusinessServices.Repositories.ResourceScheduling.Interfaces.IResourceManagersRepository" />
    public class ResourceManagersRepository : IResourceManagersRepository
    {
        /// <summary>
        /// The first SELECT returns the managed workgroups as 'Workgroup' rows. The second returns
        /// non-historical members of those same workgroups as 'Resource' rows. UNION ALL keeps
        /// duplicates, so a member of two managed workgroups is listed twice.
        /// </summary>
        private const string GetManagedResources = @"
WITH cte(GlobalWorkgroupId,
    WorkgroupId)
AS (
SELECT GlobalWorkgroupId,
    WorkgroupId
FROM FT_GetResManagersWorkGroups(@ResourceId))
SELECT 'Workgroup' [Type],
    w.WorkgroupId Id,
    w.FullName Name
FROM cte t
    INNER JOIN Workgroup w WITH (NOLOCK) ON t.GlobalWorkgroupId = w.GlobalWorkgroupId
                                            AND t.WorkgroupId = w.WorkgroupId
UNION ALL
SELECT 'Resource',
    r.ResourceId,
    r.FullName
FROM cte t
    INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON t.GlobalWorkgroupId = wm.GlobalWorkgroupId
                                                    AND t.WorkgroupId = wm.WorkgroupId
                                                    AND wm.Historical = 0x00
    INNER JOIN Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId;";

        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// A concurrent dictionary lets simultaneous Get calls read and write the cache without
        /// external locking.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, ManagedResources> _managedResources = new ConcurrentDictionary<Guid, ManagedResources>();
        /// <summary>
        /// Initializes a new instance of the <see cref="ResourceManagersRepository"/> class.
        /// </summary>
        /// <param name="connectionProvider">A <see cref="IConnectionProvider"/>.</param>
        /// <exception cref="ArgumentNullException"><paramref name="connectionProvider"/>.</exception>
        public ResourceManagersRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Gets the managed resources for the given resource.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <returns>The managed resources.</returns>
        public ManagedResources Get(Guid resourceId)
        {
            if(_managedResources.TryGetValue(resourceId, out var resources))
            {
                return resources;
            }
            // If two calls miss at the same time, both query the database and each builds its own
            // instance.
            resources = new ManagedResources();
            using (var connection = _connectionProvider.GetConnection())
            {
                foreach (dynamic record in connection.Query(GetManagedResources, new
                {
                    ResourceId = resourceId
                }))
                {
                    string type = (string)record.Type;
                    IdentityModel<Guid> resource = new IdentityModel<Guid>
                    {
                        Id = record.Id,
                        Name = record.Name
                    };
                    // The ordinal comparison matches the exact literals produced by the query, and
                    // rows with any other Type are skipped.
                    if (type.Equals("Workgroup", StringComparison.Ordinal))
                    {
                        resources.Workgroups.Add(resource);
                    }
                    else if (type.Equals("Resource", StringComparison.Ordinal))
                    {
                        resources.Resources.Add(resource);
                    }
                }
            }
            // The indexer overwrites instead of throwing when another call has stored an entry
            // meanwhile, so the last writer wins.
            _managedResources[resourceId] = resources;
            return resources;
        }
    }
}
