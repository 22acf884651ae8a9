/*
 * Contract with one parameterless void method, CreateDurableJob, for implementers to supply.
 */
namespace Albezo.CommonServices.BackgroundJobs
{
    public interface IDurableJob
    {
        void CreateDurableJob();
    }
}
