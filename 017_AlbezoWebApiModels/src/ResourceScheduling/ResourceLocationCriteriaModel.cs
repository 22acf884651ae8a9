/*
 * Keeps selected resource locations as Guid identity references. Criterias has no setter, so its
 * list comes only from a constructor.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class ResourceLocationCriteriaModel
    {
        public ResourceLocationCriteriaModel(IEnumerable<IdentityModel<Guid>> items) =>
            this.Criterias = new List<IdentityModel<Guid>>(items);
        public ResourceLocationCriteriaModel() => this.Criterias = new List<IdentityModel<Guid>>();

        public ICollection<IdentityModel<Guid>> Criterias { get; }
    }
}
