/*
 * Turns task assignment failures fetched for the execution context into broken rules. Each item
 * must carry an integer ErrorCode and an integer FailureType. The error code is shifted and
 * negated into its own range, and the failure type becomes the rule's severity. An item lacking
 * either attribute as an int instead gets one error-severity rule for each missing attribute and
 * nothing more.
 */
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators
{
    public class TaskAssignmentValidator : BaseValidator, IDemandValidator
    {
        private const int ErrorIncrement = 3000;
        private const int ParameterMissingOrInvalid = -7;
        private readonly IApiErrorCodes _apiErrorCodes;
        private readonly IExecutionContext _executionContext;
        private readonly ITaskAssignmentValidatorRepository _repository;

        public TaskAssignmentValidator(IApiErrorCodes apiErrorCodes, IExecutionContext executionContext, ITaskAssignmentValidatorRepository repository)
        {
            apiErrorCodes.ArgumentIsNotNull("apiErrorCodes");
            executionContext.ArgumentIsNotNull("executionContext");
            repository.ArgumentIsNotNull("repository");

            _apiErrorCodes = apiErrorCodes;
            _executionContext = executionContext;
            _repository = repository;
        }

        /// <summary>
        /// Each item is turned into rules on its own, so one malformed item does not stop the rest.
        /// </summary>
        public IEnumerable<CommonServices.Framework.BrokenRule> Validate()
        {
            foreach (WebApi.Models.ResourceScheduling.ResourceDemandModel item in _repository.Get(_executionContext))
            {
                CreateBrokenRule(item);
            }
            return BrokenRules;
        }

        private void CreateBrokenRule(WebApi.Models.ResourceScheduling.ResourceDemandModel item)
        {
            var parameterNotFoundOrInvalid = false; ;
            // Both attributes are checked before giving up, so each missing one is reported.
            if (!item.Attributes.TryGetValue("ErrorCode", out object errorCode) || !(errorCode is int))
            {
                AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "ErrorCode", CommonServices.Rules.RuleSeverity.Error, item.Id, item.EntityId.GetValueOrDefault());
                parameterNotFoundOrInvalid = true;
            }

            if (!item.Attributes.TryGetValue("FailureType", out object failureType) || !(failureType is int))
            {
                AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "FailureType", CommonServices.Rules.RuleSeverity.Error, item.Id, item.EntityId.GetValueOrDefault());
                parameterNotFoundOrInvalid = true;
            }

            if (parameterNotFoundOrInvalid)
            {
                return;
            }

            // For example, an ErrorCode of 5 gives -(5 + 3000) = -3005, and that number is used
            // both as the rule code and to look up the message.
            var errCode = -((int)errorCode + ErrorIncrement);
            // The FailureType integer is cast directly to RuleSeverity, and the rule always names
            // FailureType as its property.
            AddBrokenRule(errCode.ToString(), _apiErrorCodes.GetMessage(errCode), "FailureType", (CommonServices.Rules.RuleSeverity)failureType, item.Id, item.EntityId.GetValueOrDefault());
        }
    }
}
