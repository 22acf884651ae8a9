/*
 * Links a resource to a skill within a skill category and lists the competencies recorded for it.
 */
using Albezo.WebApi.Models.Resource;
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Resource
{
    public class ResourceSkillModel : BaseModel
    {
        /// <summary>
        /// Competencies starts as an empty list so callers can add at once, but the public setter
        /// can still replace it with null.
        /// </summary>
        public ResourceSkillModel()
        {
            Competencies = new List<CompetencyModel>();
        }
        public IdentityModel<Guid> Resource { get; set; }
        public IdentityModel<Guid> SkillCategory { get; set; }
        public IdentityModel<Guid> Skill { get; set; }
        public IList<CompetencyModel> Competencies { get; set; }
    }
}
