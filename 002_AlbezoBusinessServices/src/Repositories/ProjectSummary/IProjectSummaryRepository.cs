/*
 * Contract with one synchronous Get that turns a ProjectSummaryArgs into a sequence of
 * ProjectSummaryDTO items.
 */
using System.Collections.Generic;

using Albezo.BusinessServices.WebEntities.ProjectSummary;

namespace Albezo.BusinessServices.Repositories.ProjectSummary
{
    public interface IProjectSummaryRepository
    {
        IEnumerable<ProjectSummaryDTO> Get(ProjectSummaryArgs args);
    }
}
