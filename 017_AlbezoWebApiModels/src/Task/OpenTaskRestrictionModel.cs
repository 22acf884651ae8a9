/*
 * Limits open tasks to a set of role IDs and workgroups, with a flag to include child workgroups;
 * both lists start empty.
 */
using Albezo.WebApi.Models.Workgroup;
using System;
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class OpenTaskRestrictionModel
    {
        public bool IncludeChildWorkgroups { get; set; }
        public IList<Guid> Roles { get; set; } = new List<Guid>();
        public IList<WorkgroupModel> Workgroups { get; set; } = new List<WorkgroupModel>();
    }
}
