/*
 * Lists selected functions as Guid identity references, plus a flag for including primary
 * functions. The list is get-only and is set by either constructor.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class FunctionCriteriaModel
    {
        public FunctionCriteriaModel(IEnumerable<IdentityModel<Guid>> items) =>
            this.Criterias = new List<IdentityModel<Guid>>(items);
        public FunctionCriteriaModel() => this.Criterias = new List<IdentityModel<Guid>>();

        public ICollection<IdentityModel<Guid>> Criterias { get; }

        public bool IncludePrimaryFunctions { get; set; }
    }
}
