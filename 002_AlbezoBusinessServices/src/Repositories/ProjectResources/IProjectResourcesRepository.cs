namespace Albezo.BusinessServices.Repositories.ProjectResources
{
    using Albezo.BusinessServices.WebEntities.ProjectResources;

    /// <summary>
    /// Project resources repository provides resources for a project based on the filter passed into this method. 
    /// </summary>
    public interface IProjectResourcesRepository
    {
        /// <summary>
        /// Gets the specified project resoruces.
        /// </summary>
        /// <param name="filter">The filter.</param>
        /// <returns>A collection of project resources.</returns>
        ProjectResources Get(ProjectResourcesFilter filter);
    }
}
