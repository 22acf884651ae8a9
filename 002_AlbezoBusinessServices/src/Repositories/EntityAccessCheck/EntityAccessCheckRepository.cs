/*
 * Answers whether a resource may access given entities by running per-type SQL on a connection
 * from the injected provider. Check looks up a SELECT template by type code, splices the ids into
 * its IN list and maps the returned rows to a dictionary keyed by (code, id). CheckEdit looks up a
 * scalar query by entity name and returns its bool. Each call opens and disposes its own
 * connection, and the two lookup tables are fixed when the object is built.
 */
using Albezo.CommonServices.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.EntityAccessCheck
{
    public class EntityAccessCheckRepository : IEntityAccessCheckRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Templates keyed by upper-case code; {0} takes the quoted id list, and each one yields
        /// EntityId and Accessible for EntityAccessCheckDTO. WGR and WKG share one query. REQ_VIEW
        /// reads Accessible from a per-resource function, so every returned request gets the same
        /// value.
        /// </summary>
        private readonly Dictionary<string, string> _getAccessCheckQueryDictionary = new Dictionary<string, string>
        {
            { "CON", "SELECT ContactId as 'EntityId', Accessible FROM AccessCheck_Contact WHERE ResourceID = @ResourceId and ContactId IN ({0})" },
            { "CUS", "SELECT CustomerId as 'EntityId', Accessible FROM AccessCheck_Customer WHERE ResourceID = @ResourceId and CustomerId IN ({0})" },
            { "ENG", "SELECT EngagementId as 'EntityId', Accessible FROM AccessCheck_Engagement WHERE ResourceID = @ResourceId and EngagementId IN ({0})" },
            { "INV", "SELECT InvoiceId as 'EntityId', Accessible FROM AccessCheck_Invoice WHERE ResourceID = @ResourceId and InvoiceId IN ({0})" },
            { "OPP", "SELECT OpportunityID as 'EntityId', Accessible FROM AccessCheck_Opportunity WHERE ResourceID = @ResourceId and OpportunityID IN ({0})" },
            { "POR", "SELECT PortfolioId as 'EntityId', Accessible FROM AccessCheck_Portfolio WHERE ResourceID = @ResourceId and PortfolioId IN ({0})" },
            { "PRD", "SELECT ProductId as 'EntityId', Accessible FROM AccessCheck_Product WHERE ResourceID = @ResourceId and ProductId IN ({0})" },
            { "PRJ", "SELECT ProjectID as 'EntityId', Accessible FROM AccessCheck_Project WHERE ResourceID = @ResourceId and ProjectID IN ({0})" },
            { "PRJ_VIEW", "SELECT ProjectID as 'EntityId', Accessible FROM AccessView_Project WHERE ResourceID = @ResourceId and ProjectID IN ({0})" },
            { "REQ", "SELECT RequestId as 'EntityId', Accessible FROM AccessCheck_Request WHERE ResourceID = @ResourceId and RequestId IN ({0})" },
            { "REQ_VIEW", "SELECT RequestId as 'EntityId', dbo.F_FindResourceFeature(@ResourceId,'VRQ')  Accessible   FROM  Request WITH (NOLOCK) WHERE  RequestId IN ({0})" },
            { "RES", "SELECT EntityId, Accessible FROM AccessCheck_ResourceLink WHERE ResourceID = @ResourceId and EntityId IN ({0})" },
            { "TSK", "SELECT TaskId as 'EntityId', Accessible FROM AccessCheck_Task WHERE ResourceID = @ResourceId and TaskId IN ({0})" },
            { "WGR", "SELECT WorkgroupId as 'EntityId', Accessible FROM AccessCheck_Workgroup WHERE ResourceID = @ResourceId and WorkgroupId IN ({0})" },
            { "WKG", "SELECT WorkgroupId as 'EntityId', Accessible FROM AccessCheck_Workgroup WHERE ResourceID = @ResourceId and WorkgroupId IN ({0})" },
            { "COM", "SELECT c.CompetitorId as 'EntityId', af.Accessible FROM Competitors c WITH(NOLOCK) CROSS APPLY AccessCheck_Feature af WHERE af.ResourceID = @ResourceId AND af.FeatureCode = 'CV' AND c.Deleted = 0x0 AND c.CompetitorId IN ({0})" },
            { "CAM", "SELECT c.CampaignId as 'EntityId', af.Accessible FROM Campaign c WITH(NOLOCK) CROSS APPLY AccessCheck_Feature af WHERE af.ResourceID = @ResourceId AND af.FeatureCode = 'VCP' AND c.Deleted = 0x0 AND c.CampaignId IN ({0})" },
        };

        /// <summary>
        /// Keys are lower-case plural names and each query passes its own code to
        /// F_AccessCheck_Edit. The default comparer is case-sensitive, so "Projects" would miss and
        /// CheckEdit would return false.
        /// </summary>
        private readonly Dictionary<string, string> _getEditAccessCheckQueryDictionary = new Dictionary<string, string>
        {
            { "customers", "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityID, 'CUS', 0x0)" },
            { "contracts", "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityID, 'ENG', 0x0)" },
            { "opportunities", "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityID, 'OPP', 0x0)" },
            { "projects", "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityID, 'PRJ', 0x0)" },
            { "requests", "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityID, 'REQ', 0x0)" },
            { "invoices", "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityID, 'INV', 0x0)" },
        };

        public EntityAccessCheckRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        public async Task<IDictionary<(string, Guid), bool>> Check(Guid resourceId, string abbreviation, params Guid[] entityIds)
        {
            var invert = abbreviation.StartsWith("!", StringComparison.OrdinalIgnoreCase);
            // Upper-casing makes the code lookup case-insensitive, so "prj" finds the PRJ
            // template.
            var abbr = (invert ? abbreviation.Substring(1) : abbreviation).ToUpper();
            if (invert)
            {
                // Distinct stops ToDictionary throwing on repeated ids, and the keys keep the text
                // as passed. For example, "!prj" with ids a, a, b gives ("!prj", a) and ("!prj",
                // b), both true, and no query runs.
                return entityIds.Distinct().ToDictionary(v => (abbreviation, v), v => true);
            }

            if (!_getAccessCheckQueryDictionary.ContainsKey(abbr))
            {
                // Unknown codes deny each distinct id, and the keys use the abbreviation as
                // passed.
                return entityIds.Distinct().ToDictionary(v => (abbreviation, v), v => false);
            }

            using (var connection = _connectionProvider.GetConnection())
            {
                var data = new
                {
                    abbr,
                    resourceId
                };

                // Ids become quoted literals in the IN list, so ids a and b give IN ('a','b');
                // only resourceId and abbr are sent as parameters.
                var results = await connection.QueryAsync<EntityAccessCheckDTO>(string.Format(_getAccessCheckQueryDictionary[abbr], string.Join(",", entityIds.Select(x => $"'{x}'"))), data);

                // These keys use the upper-cased code, and only ids with a returned row appear, so
                // an id missing from the access table is absent rather than false.
                return results.ToDictionary(v => (abbr, v.EntityId), v => v.Accessible);
            }
        }

        public bool CheckEdit(Guid resourceId, Guid entityId, string entity)
        {
            var query = string.Empty;
            // An unmapped name returns false without opening a connection.
            if (!_getEditAccessCheckQueryDictionary.TryGetValue(entity, out query))
            {
                return false;
            }

            using (var connection = _connectionProvider.GetConnection())
            {
                var data = new
                {
                    resourceId = resourceId,
                    entityId = entityId
                };

                // QuerySingle requires exactly one row and converts the function result to bool.
                return connection.QuerySingle<bool>(query, data);
            }
        }
    }
}
