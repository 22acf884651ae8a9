namespace Albezo.BusinessServices.Repositories.Project
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.BusinessServices.Project;
    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Asynchronous read access to projects, project cards and related projects.
    /// </summary>
    public interface IProjectRepository
    {
        /// <summary>
        /// Gets the datas for conversion to fte.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        /// <returns>
        /// The Task
        /// </returns>
        Task<ProjectDataForConversionToFTEDTO> GetDataForConversionToFTEAsync(System.Guid projectId);

        /// <summary>
        /// Gets the finance card.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="projectId">
        /// The project identifier.
        /// </param>
        /// <returns>
        /// The project finance card
        /// </returns>
        Task<ProjectFinanceCardDTO> GetFinanceCardAsync(IExecutionContext executionContext, System.Guid projectId);

        /// <summary>
        /// Gets the projects.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="entityFilter">
        /// The entity filter.
        /// </param>
        /// <returns>
        /// Collection of projects
        /// </returns>
        Task<IEnumerable<ProjectDTO>> GetProjectsAsync(IExecutionContext executionContext, IProjectFilter entityFilter = null);

        /// <summary>
        /// Gets the related projects.
        /// </summary>
        /// <param name="entityType">
        /// The entity type.
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// </param>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <returns>
        /// The related project collection
        /// </returns>
        Task<IEnumerable<RelatedProjectDTO>> GetRelatedProjectsAsync(RelatedProjectEntityType entityType, System.Guid entityId, string projectStatus, IExecutionContext executionContext);

        /// <summary>
        /// Gets the summary card.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="projectId">
        /// The project identifier.
        /// </param>
        /// <returns>
        /// The project summary card
        /// </returns>
        Task<ProjectSummaryCardDTO> GetSummaryCardAsync(IExecutionContext executionContext, System.Guid projectId);
    }
}
