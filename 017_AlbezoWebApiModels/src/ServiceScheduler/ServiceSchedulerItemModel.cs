namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// An item of the service scheduler worksheet: the scheduled entity, the resource it is
    /// scheduled for, and its other columns by name.
    /// </summary>
    public class ServiceSchedulerItemModel
    {
        public Guid Id { get; set; }

        public Guid EntityId { get; set; }

        public Guid ResourceId { get; set; }

        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();
    }
}
