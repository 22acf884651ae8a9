/*
 * Loads task dependency links together with the identities of the predecessor and successor tasks.
 * The constructor takes a connection provider and rejects a null one. Get opens a connection,
 * builds the SQL from the filter and maps each row to DependenciesDto. Only the Schedulable
 * association has a query; any other value throws ArgumentOutOfRangeException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.WebEntities.TaskDependency;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.TaskDependency
{
    public class DependenciesRepository : IDependenciesRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        public DependenciesRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));

            _connectionProvider = connectionProvider;
        }        

        public IEnumerable<DependenciesDto> Get(DependenciesFilterDto filter)
        {
            using (var conn = _connectionProvider.GetConnection())
            {
                // The SQL is built after the connection is opened, so an unsupported association
                // throws inside the using block and the connection is still disposed.
                return conn.Query<DependenciesDto>(GetDependenciesSQL(filter))
                            .ToList();
            }
        }

        private string GetDependenciesSQL(DependenciesFilterDto filter)
        {
            // Both enum values are cast to int, so the comparison is on their numeric values. The
            // inner joins drop any dependency whose predecessor, successor or TaskRelation row is
            // missing. The Predecessors column comes from the predecessor's task structure. The
            // text passes through ParseQueryForTempDb with BusinessComponent in place of a project
            // id.
            if ((int)filter.DependenciesAssociation == (int)AlbezoEntity.Schedulable)                
                return @"
                        SELECT rswd.PredecessorId,
	                        pr.TaskIdentity PredecessorIdentity,
	                        rswd.TaskId,
	                        su.TaskIdentity TaskIdentity,
	                        rswd.[Type],
	                        rswd.[Lag],
                            tr.TaskStructure Predecessors
                        FROM [~RSWDependency] rswd WITH (NOLOCK)
	                        INNER JOIN Tasks pr WITH (NOLOCK) ON rswd.PredecessorId = pr.TaskId
	                        INNER JOIN Tasks su WITH (NOLOCK) ON rswd.TaskId = su.TaskId
                            INNER JOIN TaskRelation tr WITH (NOLOCK) ON pr.TaskIdentity = tr.TaskIdentity
                        ".ParseQueryForTempDb(filter.ResourceId, AlbezoEntity.BusinessComponent);

            throw new ArgumentOutOfRangeException();
        }
    }
}
