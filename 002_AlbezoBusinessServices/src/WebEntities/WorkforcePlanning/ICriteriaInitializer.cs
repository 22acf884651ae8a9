/*
 * Initializes criteria either from a resource manager id or from CriteriaImpacts, each in a
 * blocking and an asynchronous form.
 */
using System;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.WorkforcePlanning;
using Albezo.WebApi.Models.WorkforcePlanning;

namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public interface ICriteriaInitializer
    {
        void Initialize(Guid resourceManagerId);

        System.Threading.Tasks.Task InitializeAsync(Guid resourceManagerId);

        void Initialize(CriteriaImpacts criteriaImpacts);

        System.Threading.Tasks.Task InitializeAsync(CriteriaImpacts criteriaImpacts);
    }
}
