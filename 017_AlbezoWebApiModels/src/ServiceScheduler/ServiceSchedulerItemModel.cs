namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// An item of the service scheduler worksheet: the scheduled entity (a task assignment or a calendar entry) and
    /// its parent, the resource it is scheduled for, its distribution slots, and its other columns by name.
    /// </summary>
    public class ServiceSchedulerItemModel
    {
        public ServiceSchedulerItemModel()
        {
        }

        public ServiceSchedulerItemModel(IEnumerable<ServiceSchedulerDistributionModel> distributions)
        {
            Distributions = new List<ServiceSchedulerDistributionModel>(distributions);
        }

        public Guid Id { get; set; }

        public Guid EntityId { get; set; }

        public Guid ParentId { get; set; }

        public Guid ResourceId { get; set; }

        public Albezo.CommonServices.AlbezoEntity EntityType { get; set; }

        public IList<ServiceSchedulerDistributionModel> Distributions { get; set; } = new List<ServiceSchedulerDistributionModel>();

        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();
    }
}
