using System;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    /// <summary>
    /// A resource an assignment is inserted for, read by the assignment repository's resource
    /// query: its current workgroup and global workgroup and its hours in a day.
    /// </summary>
    internal class ResourceDTO
    {
        public decimal ConversionToDay { get; set; }
        public string GlobalWorkgroup { get; set; }
        public Guid GlobalWorkgroupId { get; set; }
        public Guid ResourceId { get; set; }
        public string Workgroup { get; set; }
        public Guid WorkgroupId { get; set; }
    }
}
