/*
 * Bundles the inputs for running demand criteria: the criteria, a set of feature names, and run
 * flags and ids.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class DemandCriteriaArgs
    {
        /// <summary>
        /// Copies items into a HashSet, so duplicate names collapse into one; a null items argument
        /// throws.
        /// </summary>
        public DemandCriteriaArgs(IEnumerable<string> items) => this.Features = new HashSet<string>(items);
        public DemandCriteriaArgs() => this.Features = new HashSet<string>();

        public DemandCriteriaModel Criteria { get; set; }

        public ISet<string> Features { get; }

        public bool ForceExecution { get; set; }

        public Guid? Id { get; set; }

        public Guid ResourceId { get; set; }

        public bool ShowAssignedResource { get; set; }

        public bool ITD { get; set; }

        public string Language { get; set; }
    }
}
