/*
 * Scheduling validator contract that, besides Get, reads entity fields, returns a unit as a string
 * and offers a Precalculate step with no result.
 */
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface ICommonValidatorRepository
    {
        IEnumerable<ResourceDemandModel> Get(IExecutionContext executionContext);

        IEnumerable<ResourceDemandModel> GetEntitiesFields(IExecutionContext executionContext);

        string GetPndUnit(IExecutionContext executionContext);

        void Precalculate(IExecutionContext executionContext);
    }
}
