/*
 * Carries a list of project resource DTOs, which the constructor starts empty so callers can add
 * to it at once.
 */
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.ProjectResources;

namespace Albezo.BusinessServices.WebEntities.ProjectResources
{
    public class ProjectResources
    {
        public ProjectResources()
        {
            Resources = new List<ProjectResourceDTO>();
        }
        /// <summary>
        /// Only code in this assembly can replace the list.
        /// </summary>
        public IList<ProjectResourceDTO> Resources { get; internal set; }
    }
}
