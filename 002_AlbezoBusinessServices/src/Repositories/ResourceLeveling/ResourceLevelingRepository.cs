/*
 * Clears data for one process by calling the CleanDailyAllocationData stored procedure with the
 * process id and a fixed entity code. Each call opens its own connection from the static
 * ConnectionFactory and disposes it.
 */
using System;
using System.Data;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceLeveling
{
    public class ResourceLevelingRepository : IResourceLevelingRepository
    {
        private const string DeleteQuery = "dbo.CleanDailyAllocationData";

        public void Delete(Guid processId)
        {
            using var connection = ConnectionFactory.GetConnection();
            var parameters = new
            {
                ProcessId = processId,
                Entity = "PPW"
            };
            connection.Execute(DeleteQuery, parameters, commandType: CommandType.StoredProcedure);
        }
    }
}
