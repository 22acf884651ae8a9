/*
 * Keeps a table of listeners registered on entities and prunes a companion monitor table.
 * RegisterListener inserts a listener row only when the same entity type, entity id, resource and
 * group are absent, so repeated registration adds nothing. UnregisterListener deletes that row.
 * Both statements also remove monitor rows whose EntityId has no remaining listener; that check
 * matches on EntityId alone, not on EntityType.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.EntityChanges;
using Dapper;

namespace Albezo.BusinessServices.Repositories.EntityChanges
{
    public class EntityChangesRepository : IEntityChangesRepository
    {
        /// <summary>
        /// The listener row is deleted first, so the monitor cleanup that follows already sees it
        /// gone and can drop the entity's monitor row when it was the last listener.
        /// </summary>
        private const string DeleteSql = @"
        DELETE [dbo].[EntityChangesListeners]
        WHERE EntityType = @EntityType AND EntityId = @EntityId AND ResourceId = @ResourceId AND ListenerGroup = @ListenerGroup;
        DELETE EntityChangesMonitor
        FROM   EntityChangesMonitor ecm
        WHERE  NOT EXISTS (SELECT TOP 1 1
                            FROM   EntityChangesListeners ecl
                            WHERE  ecl.EntityId = ecm.EntityId);
        ";

        /// <summary>
        /// The orphan cleanup runs before the MERGE, so a new listener never stops this pass from
        /// deleting monitor rows that had no listener beforehand.
        /// </summary>
        private const string InsertSql = @"
            DELETE EntityChangesMonitor
            FROM   EntityChangesMonitor ecm
            WHERE  NOT EXISTS (SELECT TOP 1 1
                                FROM   EntityChangesListeners ecl
                                WHERE  ecl.EntityId = ecm.EntityId);
            MERGE [dbo].[EntityChangesListeners] AS t
            USING (SELECT @EntityType, @EntityId, @ResourceId, @ListenerGroup) AS s (EntityType, EntityId, ResourceId, ListenerGroup)
                ON (t.EntityType = s.EntityType AND t.EntityId = s.EntityId AND t.ResourceId = s.ResourceId AND t.ListenerGroup = s.ListenerGroup)
            WHEN NOT MATCHED THEN
                INSERT (EntityType, EntityId, ResourceId, ListenerGroup)
                VALUES (@EntityType, @EntityId, @ResourceId, @ListenerGroup);
        ";

        public void RegisterListener(EntityChangesModel model)
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                // Property names match the @ parameters in the SQL, and Dapper binds the
                // parameters by these names.
                var args = new
                {
                    model.EntityType,
                    model.EntityId,
                    model.ResourceId,
                    model.ListenerGroup
                };
                conn.Execute(InsertSql, args);
            }
        }

        public void UnregisterListener(EntityChangesModel model)
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                var args = new
                {
                    model.EntityType,
                    model.EntityId,
                    model.ResourceId,
                    model.ListenerGroup
                };
                conn.Execute(DeleteSql, args);
            }
        }
    }
}
