namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    using System;
    using System.Collections.Generic;
    using Albezo.BusinessServices.Repositories.Resource;

    /// <summary>
    /// Represents a resource request skill data transfer object.
    /// </summary>
    public class ResourceRequestSkillDTO
    {
        /// <summary>
        /// Gets or sets the skill category id.
        /// </summary>
        public Guid SkillCategoryId { get; set; }

        /// <summary>
        /// Gets or sets the skill categoy name.
        /// </summary>
        public string SkillCategoryName { get; set; }

        /// <summary>
        /// Gets or sets the skill id.
        /// </summary>
        public Guid SkillId { get; set; }

        /// <summary>
        /// Gets or sets the skill name.
        /// </summary>
        public string SkillName { get; set; }

        /// <summary>
        /// Gets or sets the competencies.
        /// </summary>
        public IList<CompetencyDTO> Competencies { get; set; } = new List<CompetencyDTO>();
    }
}
