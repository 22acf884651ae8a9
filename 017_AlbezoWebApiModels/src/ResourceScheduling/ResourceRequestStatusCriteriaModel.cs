/*
 * Keeps selected request statuses as string-keyed identity references, matching the string-typed
 * Status in ResourceRequestModel. The list has no setter.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System.Collections.Generic;

    public class ResourceRequestStatusCriteriaModel
    {
        public ResourceRequestStatusCriteriaModel(IEnumerable<IdentityModel<string>> items) =>
            this.Criterias = new List<IdentityModel<string>>(items);
        public ResourceRequestStatusCriteriaModel() => this.Criterias = new List<IdentityModel<string>>();

        public ICollection<IdentityModel<string>> Criterias { get; }
    }
}
