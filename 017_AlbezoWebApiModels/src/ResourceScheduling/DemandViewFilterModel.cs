/*
 * Pairs a resource id with an optional view id that is null when not given.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;

    public class DemandViewFilterModel
    {
        public Guid ResourceId { get; set; }

        public Guid? Id { get; set; }
    }
}
