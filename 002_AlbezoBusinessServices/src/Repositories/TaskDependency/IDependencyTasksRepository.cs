/*
 * Returns task dependencies in a dictionary keyed by Guid for a filter, and refreshes TempDb data
 * for given entity ids of one resource.
 */
using Albezo.BusinessServices.WebEntities.TaskDependency;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.TaskDependency
{
    public interface IDependencyTasksRepository
    {
        IDictionary<Guid, BusinessServices.WebEntities.TaskDependency.TaskDependency> Get(DependenciesFilterDto filter);

        void RefreshTempDbData(Guid resourceId, IEnumerable<Guid> entityIds);
    }
}
