namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// A distribution slot of a service scheduler item: its local and UTC start and end, its time zone, and its
    /// other columns by name (Effort, Enforced, UserAction, ScheduledBy).
    /// </summary>
    public class ServiceSchedulerDistributionModel
    {
        public Guid Id { get; set; }

        public DateTime StartTime { get; set; }

        public DateTime EndTime { get; set; }

        public DateTime UTCStartTime { get; set; }

        public DateTime UTCEndTime { get; set; }

        public string TimeZone { get; set; }

        public IDictionary<string, object> Attributes { get; set; } = new Dictionary<string, object>();
    }
}
