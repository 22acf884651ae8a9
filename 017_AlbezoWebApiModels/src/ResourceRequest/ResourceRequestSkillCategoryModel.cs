/*
 * Links one skill category to the requested skills under it. Skills starts as an empty list, so
 * callers can add to it without a null check.
 */
namespace Albezo.WebApi.Models.ResourceRequest
{
    using System;
    using System.Collections.Generic;

    public class ResourceRequestSkillCategoryModel : BaseModel
    {
        public IdentityModel<Guid> SkillCategory { get; set; }

        public IList<ResourceRequestSkillModel> Skills { get; set; } =
            new List<ResourceRequestSkillModel>();
    }
}
