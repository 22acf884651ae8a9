namespace Albezo.BusinessServices.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using Albezo.WebApi.Models;

    /// <summary>
    /// The managed resources the resource manager is responsible for.
    /// </summary>
    public class ManagedResources
    {
        /// <summary>
        /// The resource identifier of the resource manager.
        /// </summary>
        public Guid ResourceManagerId { get; set; }

        /// <summary>
        /// The individual managed resources.
        /// </summary>
        public IList<IdentityModel<Guid>> Resources { get; } = new List<IdentityModel<Guid>>();

        /// <summary>
        /// The managed resources in the resource manager's workgroup(s).
        /// </summary>
        public IList<IdentityModel<Guid>> Workgroups { get; } = new List<IdentityModel<Guid>>();
    }
}
