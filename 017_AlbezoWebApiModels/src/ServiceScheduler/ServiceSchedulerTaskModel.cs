namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// A task of the service scheduler worksheet, with its other columns by name (ParentId, ParentName).
    /// </summary>
    public class ServiceSchedulerTaskModel
    {
        public Guid TaskId { get; set; }

        public string Name { get; set; }

        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();
    }
}
