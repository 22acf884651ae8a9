/*
 * Checks, under the ApiPost rule set, that a function criteria's Guid is one of the function ids
 * from the functions repository, and reports error code -2206 when it is not.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Repositories.Functions;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria
{
    public class FunctionCriteriaValidator : AbstractValidator<IdentityModel<Guid>>
    {
        public FunctionCriteriaValidator(IApiErrorCodes apiErrorCodes, IFunctionsRepository functionsRepository)
        {
            RuleSet(EnumValidationRuleSets.ApiPost.ToString(), () =>
            {
                // The id set is loaded on first use and kept for this validator instance. A null
                // repository or result gives an empty set, so every id fails.
                var functions = new Lazy<HashSet<Guid>>(() =>
                    new HashSet<Guid>(functionsRepository?.Get()?.Select(x => x.Id) ?? new List<Guid>()));

                RuleFor(x => x)
                    .Must(x => functions.Value.Contains(x.Id))
                    .WithMessage(x => string.Format(apiErrorCodes.GetMessage(-2206, null), x.Id, "FunctionCriteria"))
                    .WithErrorCode((-2206).ToString());
            });
        }
    }
}
