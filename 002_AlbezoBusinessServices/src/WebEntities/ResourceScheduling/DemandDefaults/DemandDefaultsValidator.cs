/*
 * Validator for demand defaults models that defines no rules, so validating any model with it,
 * under any rule set, reports no errors.
 */
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandDefaults
{
    public class DemandDefaultsValidator : AbstractValidator<DemandDefaultsModel>
    {
        public DemandDefaultsValidator()
        {
        }
    }
}
