/*
 * Holds one competency, whose SkillId links it to the SkillDTO that QualificationRepository nests
 * it under.
 */
namespace Albezo.BusinessServices.Repositories.Qualification
{
    using System;

    public class SkillCompetencyDTO
    {
        public Guid SkillCompetencyId { get; set; }

        public string SkillCompetencyName { get; set; }

        public Guid SkillId { get; set; }
    }
}
