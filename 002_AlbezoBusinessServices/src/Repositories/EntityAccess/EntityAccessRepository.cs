/*
 * Loads which resources may edit and which may view a project. It runs one SQL batch that returns
 * two result sets and maps each set onto a list of EntityAccess. The editor set is read first and
 * the viewer set second, matching the order of the SELECT statements in projectAccessQuery. A
 * connection is opened per call inside a scope created with TransactionScopeOption.Suppress.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

using Dapper;

using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.EntityAccess
{
    /// <summary>
    /// Provides methods to retrieve entity access.
    /// </summary>
    public class EntityAccessRepository : IEntityAccessRepository
    {
        #region Constants and Fields

        /// <summary>
        /// The connection provider.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// The query to retrieve Editors and Viewers for the Project
        /// </summary>
        private const string projectAccessQuery = @"
DECLARE @EngagementId UNIQUEIDENTIFIER=
(
    SELECT EngagementId
    FROM Project WITH(NOLOCK)
    WHERE ProjectId = @EntityId
);

--- Editors
WITH CTE(ResourceId)
     AS (SELECT WM.ResourceId
         FROM Engagement E WITH(NOLOCK)
              INNER JOIN BoComanageres BO WITH(NOLOCK) ON BO.BillingOfficeId = E.BillingOfficeId
                                                          AND E.EngagementId = @EngagementId
              INNER JOIN WorkGroupMember WM WITH(NOLOCK) ON WM.resourceid = BO.Resourceid
                                                            AND WM.Historical = 0x0
         UNION
         SELECT WM.ResourceId
         FROM Engagement E WITH(NOLOCK)
              INNER JOIN BOComanageWkgrp BOW WITH(NOLOCK) ON BOW.BillingOfficeId = E.BillingOfficeId
                                                             AND E.EngagementId = @EngagementId
              INNER JOIN WorkGroupMember WM WITH(NOLOCK) ON WM.WorkGroupId = BOW.WorkGroupId
                                                            AND WM.historical = 0x0
         UNION
         SELECT P.ResourceId
         FROM ProjectComanageMember P WITH(NOLOCK)
              INNER JOIN WorkGroupMember WM WITH(NOLOCK) ON WM.ResourceId = p.ResourceId
                                                            AND WM.Historical = 0x0
                                                            AND P.ProjectId = @EntityId)
     SELECT r.ResourceId Id, 
            r.Name
     FROM CTE
          INNER JOIN Resources r WITH(NOLOCK) ON CTE.ResourceId = r.ResourceId
          INNER JOIN dbo.FT_GetResourcesByFeatures('MTK') mtk ON mtk.ResourceId = R.ResourceId
     WHERE r.Deleted = 0x0        
     ORDER BY Name;

-- viewers
SELECT r.ResourceId Id, 
       r.Name
FROM Resources r WITH(NOLOCK)
     INNER JOIN dbo.FT_GetResourcesByFeatures('VPJ,EPJ') ft ON r.ResourceId = ft.ResourceId
     INNER JOIN ProjectAvailableto pat WITH(NOLOCK) ON pat.ResourceId = r.ResourceId
                                                       AND pat.ProjectId = @EntityId
WHERE r.Deleted = 0x0
ORDER BY r.Name;";

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="EntityAccessRepository"/> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        /// <exception cref="System.ArgumentNullException">
        /// When <paramref name="connectionProvider"/> is null.
        /// </exception>
        public EntityAccessRepository(IConnectionProvider connectionProvider)
        {
            // A null provider is rejected at construction, so GetEntityAccessAsync never works
            // with a missing connection source.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Gets the entity access list which have Editor or Viewer level of acess to the supplied
        /// <see cref="CPEntity"/> and Id
        /// </summary>
        /// <param name="executionContext">The execution context</param>
        /// <param name="cpEntity">The entity type</param>
        /// <param name="entityId">The instance of the entity</param>
        /// <returns><see cref="EntityAccess"/></returns>
        /// <exception cref="ArgumentNullException">When <paramref name="executionContext"/> is null.</exception>
        public async Task<EntityAccess> GetEntityAccessAsync(IExecutionContext executionContext, CPEntity cpEntity, Guid entityId)
        {
            // The context is checked before any connection work, since its ResourceId is read just
            // below.
            executionContext.ArgumentIsNotNull(nameof(executionContext));
            // Editors and Viewers start as empty lists and are replaced by the two reads. An empty
            // result set still gives an empty list from ToList, never null.
            var entityAccess = new EntityAccess();
            // EntityId is the project id, and the query looks up the project's engagement from it.
            // When no project matches, @EngagementId stays NULL, so the two billing-office
            // branches match nothing and only ProjectComanageMember rows can yield editors.
            var queryParameters = new
            {
                EntityId = entityId,
                LoggedInUserId = executionContext.ResourceId
            };
            // With TransactionScopeOption.Suppress the read does not join any ambient transaction
            // of the caller.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            {
                // Both the connection and the multi-result reader are disposed on leaving the
                // block, reader first, after both sets have been read.
                using (var connection = _connectionProvider.GetConnection())
                using (var results = await connection.QueryMultipleAsync(projectAccessQuery, queryParameters).ConfigureAwait(false))
                {
                    // Editors come from the first set: resources reached through the engagement's
                    // billing office co-managers, its co-manage workgroups or the project's
                    // co-manage members. Each needs a non-historical workgroup membership, a
                    // non-deleted resource and a match in FT_GetResourcesByFeatures('MTK'). UNION
                    // removes repeats, and rows are sorted by name.
                    entityAccess.Editors = results.Read<EntityAccessResourceDTO>().ToList();
                    // Viewers come from the second set: non-deleted resources in
                    // ProjectAvailableto for this project that are returned by
                    // FT_GetResourcesByFeatures('VPJ,EPJ'), sorted by name. This read must follow
                    // the editor read, because the reader hands back sets in query order.
                    entityAccess.Viewers = results.Read<EntityAccessResourceDTO>().ToList();
                }
            }

            return entityAccess;
        }
        #endregion
    }
}
