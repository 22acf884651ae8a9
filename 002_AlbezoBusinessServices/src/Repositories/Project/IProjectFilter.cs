namespace Albezo.BusinessServices.Repositories.Project
{
    using Albezo.BusinessServices.Repositories.EntityFilter;

    /// <summary>
    /// Project entity filter.
    /// </summary>
    public interface IProjectFilter : IEntityFilter
    {
        /// <summary>
        /// Gets or sets a value indicating whether to intersect with my projects
        /// True, intersect with my project, FALSE, my project wont be considered.
        /// </summary>
        bool IntersectMyProjects { get; set; }

        /// <summary>
        /// Gets my projects join.
        /// </summary>
        /// <returns>The sql string.</returns>
        string GetMyProjectsJoin();
    }
}
