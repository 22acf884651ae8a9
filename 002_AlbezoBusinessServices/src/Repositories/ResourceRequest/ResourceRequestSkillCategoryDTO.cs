namespace Albezo.BusinessServices.Repositories.ResourceRequest
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Represents a resource request skill category data transfer object.
    /// </summary>
    public class ResourceRequestSkillCategoryDTO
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
        /// Gets or sets the skills.
        /// </summary>
        public IList<ResourceRequestSkillDTO> Skills { get; set; } = new List<ResourceRequestSkillDTO>();
    }
}
