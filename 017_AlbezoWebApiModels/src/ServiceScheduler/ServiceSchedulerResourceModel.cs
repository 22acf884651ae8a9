namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// A resource of the service scheduler worksheet: its name, time zone and working day, and its other columns by
    /// name (IsValid).
    /// </summary>
    public class ServiceSchedulerResourceModel
    {
        public Guid ResourceId { get; set; }

        public string Name { get; set; }

        public string TimeZone { get; set; }

        public DateTime? WorkStartTime { get; set; }

        public DateTime? WorkEndTime { get; set; }

        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();
    }
}
