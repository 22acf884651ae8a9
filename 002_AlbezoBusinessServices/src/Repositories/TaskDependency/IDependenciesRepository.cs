/*
 * One synchronous Get that returns DependenciesDto items matching a DependenciesFilterDto.
 */
using Albezo.BusinessServices.WebEntities.TaskDependency;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.TaskDependency
{
    public interface IDependenciesRepository
    {
        IEnumerable<DependenciesDto> Get(DependenciesFilterDto filter);
    }
}
