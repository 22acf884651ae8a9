/*
 * Checks opportunity service demands against their fiscal period bounds. Each demand fetched for
 * the execution context must carry a boolean HasFiscalPeriods attribute. When that attribute is
 * true, the planned start and finish are compared with the minimum and maximum fiscal period dates
 * the demand also carries. Missing or wrongly typed attributes and out-of-range dates are recorded
 * as error-severity broken rules, tagged with the demand id and the entity id (its default when
 * null). Validate returns the rules gathered through the inherited AddBrokenRule.
 */
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators
{
    public class OpportunityServiceValidator : BaseValidator, IDemandValidator
    {
        /// <summary>
        /// Each rule gets the code in string form and the message looked up for the same number.
        /// </summary>
        private const int ParameterMissingOrInvalid = -7;
        private const int PlannedDatesOutsideFiscalPeriodsError = -3004;
        private readonly IApiErrorCodes _apiErrorCodes;
        private readonly IExecutionContext _executionContext;
        private readonly IOpportunityServicesValidatorRepository _repository;

        public OpportunityServiceValidator(IApiErrorCodes apiErrorCodes, IExecutionContext executionContext, IOpportunityServicesValidatorRepository repository)
        {
            apiErrorCodes.ArgumentIsNotNull("apiErrorCodes");
            executionContext.ArgumentIsNotNull("executionContext");
            repository.ArgumentIsNotNull("repository");

            _apiErrorCodes = apiErrorCodes;
            _executionContext = executionContext;
            _repository = repository;
        }

        public IEnumerable<CommonServices.Framework.BrokenRule> Validate()
        {
            bool parameterNotFoundOrInvalid = false;

            foreach (WebApi.Models.ResourceScheduling.ResourceDemandModel demand in _repository.Get(_executionContext))
            {
                // The flag is reset for each demand, so one bad demand does not skip the date
                // checks of the next.
                parameterNotFoundOrInvalid = false;
                if (!demand.Attributes.TryGetValue("HasFiscalPeriods", out object servicesHaveFiscalPeriods) || !(servicesHaveFiscalPeriods is bool))
                {
                    AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "HasFiscalPeriods", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
                    parameterNotFoundOrInvalid = true;
                }

                // Demands without fiscal periods are skipped. The two date checks run
                // independently, so one demand can gain up to four rules.
                if (!parameterNotFoundOrInvalid && (bool)servicesHaveFiscalPeriods)
                {
                    IsPlannedStartBeforeFirstFiscalPeriodStartDate(demand);
                    IsPlannedFinishAfterLastFiscalPeriodEndDate(demand);
                }
            }

            return BrokenRules;
        }

        private void IsPlannedFinishAfterLastFiscalPeriodEndDate(WebApi.Models.ResourceScheduling.ResourceDemandModel demand)
        {
            bool parameterNotFoundOrInvalid = false;

            // Both attributes are checked before returning, so every missing one is reported, not
            // just the first.
            if (!demand.Attributes.TryGetValue("PlannedFinish", out object plannedFinish) || !(plannedFinish is DateTime))
            {
                AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "PlannedFinish", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
                parameterNotFoundOrInvalid = true;
            }

            if (!demand.Attributes.TryGetValue("MaximumFPDate", out object maximumFPDate) || !(maximumFPDate is DateTime))
            {
                AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "MaximumFPDate", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
                parameterNotFoundOrInvalid = true;
            }

            if (parameterNotFoundOrInvalid)
            {
                return;
            }

            // A finish equal to the maximum date passes. A finish one day past it gets
            // PlannedDatesOutsideFiscalPeriodsError on PlannedFinish.
            if (DateTime.Compare((DateTime)maximumFPDate, (DateTime)plannedFinish) >= 0)
            {
                return;
            }

            AddBrokenRule((PlannedDatesOutsideFiscalPeriodsError).ToString(), _apiErrorCodes.GetMessage(PlannedDatesOutsideFiscalPeriodsError), "PlannedFinish", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
        }

        private void IsPlannedStartBeforeFirstFiscalPeriodStartDate(WebApi.Models.ResourceScheduling.ResourceDemandModel demand)
        {
            bool parameterNotFoundOrInvalid = false;

            // Both attributes are checked before returning, so every missing one is reported.
            if (!demand.Attributes.TryGetValue("PlannedStart", out object plannedStart) || !(plannedStart is DateTime))
            {
                AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "PlannedStart", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
                parameterNotFoundOrInvalid = true;
            }

            if (!demand.Attributes.TryGetValue("MinimumFPDate", out object minimumFPDate) || !(minimumFPDate is DateTime))
            {
                AddBrokenRule((ParameterMissingOrInvalid).ToString(), _apiErrorCodes.GetMessage(ParameterMissingOrInvalid), "MinimumFPDate", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
                parameterNotFoundOrInvalid = true;
            }

            if (parameterNotFoundOrInvalid)
            {
                return;
            }

            // A start equal to the minimum date passes. A start one day earlier is reported
            // against PlannedStart.
            if (DateTime.Compare((DateTime)plannedStart, (DateTime)minimumFPDate) >= 0)
            {
                return;
            }

            AddBrokenRule((PlannedDatesOutsideFiscalPeriodsError).ToString(), _apiErrorCodes.GetMessage(PlannedDatesOutsideFiscalPeriodsError), "PlannedStart", CommonServices.Rules.RuleSeverity.Error, demand.Id, demand.EntityId.GetValueOrDefault());
        }
    }
}
