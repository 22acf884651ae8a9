/*
 * Rejects a demand type criteria whose DemandType is not a defined value of its enum, but only
 * when the ApiPost rule set is run. The failure carries error code -2206 and a message built from
 * that code's template with the bad value and the criteria name.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public class DemandTypeCriteriaValidator : AbstractValidator<DemandTypeCriteriaModel>
    {
        private const int InvalidFieldOption = -2206;

        private readonly IApiErrorCodes _apiErrorCodes;

        public DemandTypeCriteriaValidator(IApiErrorCodes apiErrorCodes)
        {
            _apiErrorCodes = apiErrorCodes;

            AddCommonRules();
        }

        private void AddCommonRules()
        {
            RuleSet(EnumValidationRuleSets.ApiPost.ToString(), () =>
            {
                RuleFor(x => x.DemandType)
                    .IsInEnum()
                    .WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidFieldOption, null), x.DemandType, "DemandTypeCriteria"))
                    .WithErrorCode(InvalidFieldOption.ToString());
            });
        }
    }
}
