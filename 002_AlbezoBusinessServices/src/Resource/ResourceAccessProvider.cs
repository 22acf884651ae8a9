/*
 * Asks the database whether one id may edit another by passing both ids, with the fixed arguments
 * 'RES' and '0', to an access-check function and reading back one boolean column.
 */
using System;
using System.Data;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Resource
{
    public class ResourceAccessProvider : IResourceAccessProvider
    {
        private readonly IConnectionProvider _connectionProvider;

        private const string EditAccessQuery =
            "SELECT dbo.F_AccessCheck_Edit(@ResourceId, @EntityId, 'RES', '0') AS UserCanEdit ";

        public ResourceAccessProvider(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public bool HasEditAccess(Guid sourceId, Guid targetId)
        {
            // An empty id on either side returns false before any connection is opened.
            if (sourceId == Guid.Empty || targetId == Guid.Empty)
                return false;

            using var connection = _connectionProvider.GetConnection();
            // sourceId binds to @ResourceId and targetId to @EntityId.
            var queryResult = connection.Query(EditAccessQuery, new
            {
                ResourceId = sourceId,
                EntityId = targetId
            });

            // Only the first row's UserCanEdit value is read, and it is cast directly to bool.
            return (bool)queryResult.Select(x => x.UserCanEdit).FirstOrDefault();
        }
    }
}
