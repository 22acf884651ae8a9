/*
 * Requires a resource request status criteria to have a non-empty string Id when the ApiPost rule
 * set runs. A null, empty or whitespace Id fails with error code -2206 and a message from that
 * code's template holding the Id and the criteria name.
 */
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public class ResourceRequestStatusValidator : AbstractValidator<IdentityModel<string>>
    {
        private const int InvalidFieldOption = -2206;

        private readonly IApiErrorCodes _apiErrorCodes;

        public ResourceRequestStatusValidator(IApiErrorCodes apiErrorCodes)
        {
            _apiErrorCodes = apiErrorCodes;

            AddCommonRules();
        }

        private void AddCommonRules()
        {
            RuleSet(EnumValidationRuleSets.ApiPost.ToString(), () =>
            {
                RuleFor(x => x.Id)
                    .NotEmpty()
                    .WithMessage(x => string.Format(_apiErrorCodes.GetMessage(InvalidFieldOption, null), x.Id, "ResourceRequestStatusCriteria"))
                    .WithErrorCode(InvalidFieldOption.ToString());
            });
        }

    }
}
