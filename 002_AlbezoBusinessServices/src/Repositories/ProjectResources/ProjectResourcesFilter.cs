/*
 * Plain property bag of filter values: one resource id, one project id, a set of feature names and
 * extra resource ids.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.ProjectResources
{
    public class ProjectResourcesFilter
    {
        public Guid ResourceId { get; set; }
        public Guid ProjectId { get; set; }
        public IEnumerable<string> Features { get; set; }
        public IEnumerable<Guid> AdditionalResourceIds { get; set; }
    }
}
