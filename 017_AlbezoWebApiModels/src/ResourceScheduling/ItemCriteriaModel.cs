/*
 * Wraps a get-only list of Guid identity references. The items constructor copies its input, and
 * the default constructor starts the list empty.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class ItemCriteriaModel
    {
        public ItemCriteriaModel(IEnumerable<IdentityModel<Guid>> items) =>
            this.Criterias = new List<IdentityModel<Guid>>(items);
        public ItemCriteriaModel() => this.Criterias = new List<IdentityModel<Guid>>();

        public ICollection<IdentityModel<Guid>> Criterias { get; }
    }
}
