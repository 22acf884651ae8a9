/*
 * Holds one task's data as plain settable properties: name, WBS code and order, draft flag,
 * day-conversion factor, user action and configurable fields text.
 */
namespace Albezo.BusinessServices.Repositories.Tasks
{
    using System;

    internal class TaskDTO
    {
        public decimal ConversionToDay { get; set; }
        public bool Draft { get; set; }
        public string Name { get; set; }
        public Guid TaskId { get; set; }
        public string UserAction { get; set; }
        public string WBS { get; set; }
        public int WBSOrder { get; set; }
        public string ConfigurableFields { get; set; }
    }
}
