/*
 * Holds selected resources as Guid identity references in a get-only list, so callers add to the
 * list rather than replace it.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class ResourceCriteriaModel
    {
        public ResourceCriteriaModel(IEnumerable<IdentityModel<Guid>> items) =>
            this.Criterias = new List<IdentityModel<Guid>>(items);
        public ResourceCriteriaModel() => this.Criterias = new List<IdentityModel<Guid>>();

        public ICollection<IdentityModel<Guid>> Criterias { get; }
    }
}
