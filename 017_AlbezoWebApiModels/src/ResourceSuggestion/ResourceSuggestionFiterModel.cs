/*
 * Carries the inputs for a resource suggestion: project and task ids, start and finish, required
 * effort, an optional billing role and function, and lists of competency, skill and skill category
 * ids that start empty.
 */
namespace Albezo.WebApi.Models.ResourceSuggestion
{
    using System;
    using System.Collections.Generic;

    public class ResourceSuggestionFiterModel
    {
        public Guid?	BillingRoleId	{	get;	set;	}

        public decimal	Effort	{	get;	set;	}

        public DateTime	Finish	{	get;	set;	}

        public Guid?	FunctionId	{	get;	set;	}

        public Guid	ProjectId	{	get;	set;	}

        public DateTime	Start	{	get;	set;	}

        public Guid	TaskId	{	get;	set;	}

        public IList<Guid> Competencies { get; set; } = new List<Guid>();

        public IList<Guid> Skills { get; set; } = new List<Guid>();

        public IList<Guid> SkillCategories { get; set; } = new List<Guid>();
    }
}
