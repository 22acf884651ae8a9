/*
 * Describes one suggested resource with its available effort, an optional margin, its function and
 * its skills. Skills reuses ResourceSkillModel and starts empty.
 */
namespace Albezo.WebApi.Models.ResourceSuggestion
{
    using System.Collections.Generic;
    using Resource;

    public class ResourceSuggestionModel
    {
        public decimal	AvailableEffort	{	get;	set;	}

        public IdentityModel<System.Guid?>	Function	{	get;	set;	}

        public decimal?	Margin	{	get;	set;	}

        public IdentityModel<System.Guid?>	Resource	{	get;	set;	}

        public IList<ResourceSkillModel> Skills { get; set; } = new List<ResourceSkillModel>();
    }
}
