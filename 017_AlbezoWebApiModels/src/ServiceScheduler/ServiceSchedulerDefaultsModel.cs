namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// The service scheduler defaults of a resource: the UTC date the worksheet's day offsets count from
    /// (written to its ~ServiceSchedulerSettings as @ResourceId and @UTCOffsetDate).
    /// </summary>
    public class ServiceSchedulerDefaultsModel
    {
        public Guid ResourceId { get; set; }

        public DateTime? UTCOffsetDate { get; set; }
    }
}
