namespace Albezo.WebApi.Models.ServiceScheduler
{
    /// <summary>
    /// Service scheduler model named by the service scheduler repositories; its members come with the callers that
    /// are still left out of 002's build.
    /// </summary>
    public class ServiceSchedulerDefaultsModel
    {
    }
}
