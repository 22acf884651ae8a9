/*
 * Carries the actual effort distributions for one entity, reusing the task
 * EffortDistributionModel. The list starts empty rather than null.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using Task;

    public class DemandActualModel
    {
        public Guid	EntityId	{	get;	set;	}

        public IList<EffortDistributionModel> ActualDistributions { get; set; } =
            new List<EffortDistributionModel>();
    }
}
