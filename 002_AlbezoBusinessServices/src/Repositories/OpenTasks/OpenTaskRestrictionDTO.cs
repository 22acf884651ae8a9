/*
 * Holds a task's restriction flag, role ids and workgroup rows. Both lists start empty rather than
 * null.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.OpenTasks
{
    public class OpenTaskRestrictionDTO
    {
        public bool IncludeChildWorkgroups { get; set; }

        public IList<Guid> Roles { get; set; } = new List<Guid>();

        public IList<Workgroup.WorkgroupDTO> Workgroups { get; set; } = new List<Workgroup.WorkgroupDTO>();
    }
}
