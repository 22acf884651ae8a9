/*
 * Holds one skill category with its id, name and nested skills, where Skills starts as an empty
 * list rather than null.
 */
namespace Albezo.BusinessServices.Repositories.Qualification
{
    using System;
    using System.Collections.Generic;

    public class SkillCategoryDTO
    {
        public Guid SkillCategoryId { get; set; }

        public string SkillCategoryName { get; set; }

        public IList<SkillDTO> Skills { get; set; } = new List<SkillDTO>();
    }
}
