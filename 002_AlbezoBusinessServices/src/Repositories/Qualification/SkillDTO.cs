/*
 * Holds one skill, tied to its category by SkillCategoryId. SkillCompetencies starts empty and is
 * filled by QualificationRepository when matching competencies exist.
 */
namespace Albezo.BusinessServices.Repositories.Qualification
{
    using System;
    using System.Collections.Generic;

    public class SkillDTO
    {
        public Guid SkillCategoryId { get; set; }

        public Guid SkillId { get; set; }

        public string SkillName { get; set; }

        public IList<SkillCompetencyDTO> SkillCompetencies { get; set; } = new List<SkillCompetencyDTO>();
    }
}
