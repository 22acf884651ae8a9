using System;
using System.Threading.Tasks;
using Albezo.CommonServices;


namespace Albezo.BusinessServices.Repositories.ServiceScheduler
{
    /// <summary>
    /// This is a Model class (not a CSLA Business Object) meant to be used to insert Service Scheduler Committed Items
    /// </summary>
    public class ServiceSchedulerCommittedItem
    {
        public string Customer { get; set; }

        public decimal Effort { get; set; }

        /// <summary>
        /// Read together with EntityType to identify the referenced record; an unset value is
        /// Guid.Empty.
        /// </summary>
        public Guid EntityId { get; set; }

        public AlbezoEntity EntityType { get; set; }

        public string Manager { get; set; }
        
        public int Offset { get; set; }
        
        public string Project { get; set; }

        public Guid ResourceId { get; set; }

        /// <summary>
        /// Inside this class the name Task refers to this property, so the System.Threading.Tasks
        /// type would need full qualification here.
        /// </summary>
        public string Task { get; set; }
    }
}
