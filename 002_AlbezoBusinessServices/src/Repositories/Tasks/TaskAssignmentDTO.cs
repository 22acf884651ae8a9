using System;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    /// <summary>
    /// An assignment already in the worksheet's temp tables, read by the existing-assignment
    /// queries. Dapper maps the columns to these properties by name.
    /// </summary>
    internal class TaskAssignmentDTO
    {
        public Guid ResourceId { get; set; }
        public Guid TaskAssignmentId { get; set; }
        public Guid TaskId { get; set; }
        public string UserAction { get; set; }
        public string ConfigurableFields { get; set; }
    }
}
