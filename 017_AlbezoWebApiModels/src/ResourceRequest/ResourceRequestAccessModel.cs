/*
 * Pairs two request-wide access flags with per-field access entries. Fields has no initializer, so
 * it is null until assigned.
 */
namespace Albezo.WebApi.Models.ResourceRequest
{
    using System.Collections.Generic;

    public class ResourceRequestAccessModel : BaseModel
    {
        public IEnumerable<ResourceRequestFieldAccessModel> Fields { get; set; }

        public bool FullAccess { get; set; }

        public bool InitiatorAccess { get; set; }
    }
}
