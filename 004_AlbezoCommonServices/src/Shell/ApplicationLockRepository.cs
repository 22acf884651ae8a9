/*
 * Loads the application lock settings row and maps it into an ApplicationLockSettingsModel. The
 * repository holds only a connection provider. Get opens a connection for each call, runs a fixed
 * query that joins the settings to the resource who last updated them, and copies the returned
 * columns onto the model.
 */
using System;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.Shell;
using Dapper;

namespace Albezo.CommonServices.Shell
{
    public class ApplicationLockRepository : IApplicationLockRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public ApplicationLockRepository(IConnectionProvider connectionProvider)
        {
            if (connectionProvider == null)
            {
                throw new ArgumentNullException(nameof(connectionProvider));
            }

            _connectionProvider = connectionProvider;
        }

        public async Task<ApplicationLockSettingsModel> Get()
        {
            // The inner join drops the settings row when UpdatedBy has no matching resource, so
            // Get then returns null, the same as when no row exists. GETDATE() returns the
            // database server's current time alongside the settings.
            const string sql = @"SELECT ls.LockCP, 
       ls.LockImmediately, 
       ls.LockDate, 
       ls.EnableAdminAccess, 
       ls.EnableForceLogoff, 
       ls.EnableWarnings, 
       ls.WarningThreshold, 
       ls.WarningMessage, 
       ls.LockedMessage, 
       ls.UpdatedOn, 
       ls.UpdatedBy UpdatedById, 
       r.FullName UpdatedBy, 
       GETDATE() CurrentDate
FROM LockSettings ls WITH(NOLOCK)
     INNER JOIN Resources r WITH(NOLOCK) ON ls.UpdatedBy = r.ResourceId
WHERE ls.LockCP = 0x01;";

            using (var connection = _connectionProvider.GetConnection())
            {
                // Dapper returns null when no row matches and throws when more than one row
                // matches.
                dynamic result = await connection.QuerySingleOrDefaultAsync(sql);

                if (result == null)
                {
                    return null;
                }

                // Some column names differ from the model's names: EnableAdminAccess fills
                // AdminFullAccess and LockedMessage fills LockMessage. The UpdatedById and
                // UpdatedBy aliases together form the updater's identity.
                return new ApplicationLockSettingsModel
                {
                    LockImmediately = result.LockImmediately,
                    LockDate = result.LockDate,
                    AdminFullAccess = result.EnableAdminAccess,
                    EnableForceLogoff = result.EnableForceLogoff,
                    EnableWarnings = result.EnableWarnings,
                    LockMessage = result.LockedMessage,
                    WarningMessage = result.WarningMessage,
                    UpdatedOn = result.UpdatedOn,
                    WarningThreshold = result.WarningThreshold,
                    UpdatedBy = new IdentityModel<Guid>
                    {
                        Id = result.UpdatedById,
                        Name = result.UpdatedBy
                    },
                    CurrentDate = result.CurrentDate
                };
            }
        }
    }
}
