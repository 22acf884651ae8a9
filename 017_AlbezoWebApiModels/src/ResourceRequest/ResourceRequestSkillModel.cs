/*
 * Pairs a requested skill with its competencies, reusing CompetencyModel from the Resource models.
 * Competencies starts as an empty list.
 */
namespace Albezo.WebApi.Models.ResourceRequest
{
    using System;
    using System.Collections.Generic;
    using Resource;

    public class ResourceRequestSkillModel : BaseModel
    {
        public IdentityModel<Guid> Skill { get; set; }

        public IList<CompetencyModel> Competencies { get; set; } =
            new List<CompetencyModel>();
    }
}
