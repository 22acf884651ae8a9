/*
 * Keeps selected workgroups as Guid identity references in a get-only list that either constructor
 * fills, empty by default.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class WorkgroupCriteriaModel
    {
        public WorkgroupCriteriaModel(IEnumerable<IdentityModel<Guid>> items) =>
            this.Criterias = new List<IdentityModel<Guid>>(items);
        public WorkgroupCriteriaModel() => this.Criterias = new List<IdentityModel<Guid>>();

        public ICollection<IdentityModel<Guid>> Criterias { get; }
    }
}
