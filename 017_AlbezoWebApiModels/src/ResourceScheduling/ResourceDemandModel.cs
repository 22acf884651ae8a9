/*
 * Forms one node of a demand tree: a free-form attribute map, child nodes of the same type, effort
 * distributions, and errors for that node.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using Error;
    using Task;

    public class ResourceDemandModel
    {
        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();

        public IList<ResourceDemandModel> Children { get; set; } = new List<ResourceDemandModel>();

        public IList<EffortDistributionModel> EffortDistributions { get; set; } =
            new List<EffortDistributionModel>();

        public ResourceDemandModel()
		{
			this.Errors = new List<ErrorModel>();
		}
		
		/// <summary>
		/// Copies errors into a new list; the default constructor starts with an empty one, so
		/// Errors begins non-null either way.
		/// </summary>
		public ResourceDemandModel(IEnumerable<ErrorModel> errors)
		{
			this.Errors = new List<ErrorModel>(errors);
		}

		public Guid? EntityId { get; set; }

        public int Id { get; set; }

        public IList<ErrorModel> Errors { get; set; }
    }
}
