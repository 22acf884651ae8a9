/*
 * Declares project query builders returning strings: a filter-driven project list, associated
 * projects by related entity type, and data for FTE conversion.
 */
namespace Albezo.BusinessServices.Repositories.Project
{
    using Albezo.BusinessServices.Project;

    public interface IProjectQueryProvider
    {
        string GetRetrievalProjectsQuery(IProjectFilter filter);

        string GetRetrievalQueryAssociatedProjects(RelatedProjectEntityType entityType);

        string GetRetrievalQueryDataForConversionToFTE();
    }
}
