namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// A distribution row of a service scheduler item, its columns by name.
    /// </summary>
    public class ServiceSchedulerDistributionModel
    {
        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();
    }
}
