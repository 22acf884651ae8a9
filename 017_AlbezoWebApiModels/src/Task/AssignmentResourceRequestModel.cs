/*
 * Describes a resource request for one task assignment: the wanted categories, competencies and
 * skills as ID lists, an optional named resource, a request count, comments and a status.
 */
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Task
{
    public class AssignmentResourceRequestModel : BaseModel
    {        
        /// <summary>
        /// These ID lists have no initializer, so they stay null until assigned.
        /// </summary>
        public IList<Guid> Categories { get; set; }        
        public string Comments { get; set; }        
        public IList<Guid> Competencies { get; set; }        
        public string CurrentStatus { get; set; }
        public byte NumberRequests { get; set; }
        public IList<Guid> Skills { get; set; }
        /// <summary>
        /// The Guid? type argument lets the request name no specific resource.
        /// </summary>
        public IdentityModel<Guid?> RequestedResource { get; set; }        
        public Guid TaskAssignmentId { get; set; }
    }
}
