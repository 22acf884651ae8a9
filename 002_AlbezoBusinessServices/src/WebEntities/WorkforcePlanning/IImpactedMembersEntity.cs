/*
 * Asynchronous workforce planning steps that obtain CriteriaImpacts either from demand changes or
 * from criteria, and that process criteria impacts without returning a value.
 */
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.WorkforcePlanning;
using Albezo.WebApi.Models.WorkforcePlanning;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public interface IImpactedMembersEntity
    {
        System.Threading.Tasks.Task ProcessCriteriaImpactsAsync();
        Task<CriteriaImpacts> GetDemandChangesAsync();
        Task<CriteriaImpacts> GetCriteriaImpactsAsync();
    }
}
