/*
 * Validates demand view models against named rule sets before passing them to the repository to
 * add, update or delete, and runs a stored view through the demand view executer. Each write path
 * calls ValidateEntity first and then reads BrokenRules from the validator base, so the outcome
 * depends on that inherited state. When rules are broken, the repository is not touched and the
 * method returns quietly instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
	public class DemandViewEntity : ValidatorBase<DemandViewModel>, IDemandViewEntity
	{
		private readonly IDemandViewExecuter _demandViewExecuter;
		private readonly IDemandViewRepository _demandViewRepository;

		public DemandViewEntity(
			IDemandViewRepository demandViewRepository,
			IDemandViewExecuter demandViewExecuter,
			IValidator<DemandViewModel> validator) : base(validator)
		{
			demandViewRepository.ArgumentIsNotNull(nameof(demandViewRepository));
			demandViewExecuter.ArgumentIsNotNull(nameof(demandViewExecuter));
			validator.ArgumentIsNotNull(nameof(validator));

			_demandViewRepository = demandViewRepository;
			_demandViewExecuter   = demandViewExecuter;
		}

		/// <summary>
		/// Loads the stored view first so the Delete rule set can check it. If any rule breaks, the
		/// method returns without deleting, and the caller learns of it only through BrokenRules.
		/// </summary>
		public void Delete(IExecutionContext executionContext, Guid viewId)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			viewId.ArgumentIsNotNull(nameof(viewId));

			var view = Get(executionContext, viewId);
			ValidateEntity(view, EnumValidationRuleSets.Delete);

			if(BrokenRules.Any())
			{
				return;
			}
			
			_demandViewRepository.Delete(viewId);
		}

		public DemandViewModel Add(IExecutionContext executionContext, DemandViewModel view)
        {
	        executionContext.ArgumentIsNotNull(nameof(executionContext));
	        view.ArgumentIsNotNull(nameof(view));

			ValidateEntity(view, EnumValidationRuleSets.Add);

			// On broken rules the caller gets back the same instance it passed in, not a persisted
			// copy, so the return value alone does not show whether the add happened.
			return BrokenRules.Any() ? view : _demandViewRepository.Add(executionContext, view);
        }

        public async Task<IEnumerable<ResourceDemandModel>> ExecuteViewAsync(IExecutionContext executionContext, Guid viewId, bool forceExecution = false)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			viewId.ArgumentIsNotNull(nameof(viewId));

			// Only two column rules are checked here, not a whole rule set. A missing view yields
			// null, while a view that fails these rules yields an empty list, so callers can tell
			// the two cases apart.
			var view = _demandViewRepository.GetView(executionContext, viewId);
			if(view != null)
			{
				ValidateEntity(view, new[] { nameof(DemandViewModel.HiddenColumnsAtGroupLevel), nameof(DemandViewModel.NoVisibleColumnAtLowestLevel) });

				if(BrokenRules.Any())
				{
					return new List<ResourceDemandModel>();
				}
			}

			return view != null ? await _demandViewExecuter.ExecuteViewAsync(executionContext, view, forceExecution) : null;
		}

		public DemandViewModel Get(IExecutionContext executionContext, Guid viewId)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			viewId.ArgumentIsNotNull(nameof(viewId));
            return _demandViewRepository.GetView(executionContext, viewId);
		}

		public IEnumerable<DemandViewModel> Get(IExecutionContext executionContext)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
            return _demandViewRepository.Get(executionContext);
		}

		public DemandViewModel Update(IExecutionContext executionContext, DemandViewModel view)
        {
	        executionContext.ArgumentIsNotNull(nameof(executionContext));
	        view.ArgumentIsNotNull(nameof(view));

	        ValidateEntity(view, EnumValidationRuleSets.Update);

	        // Same contract as Add: the input is returned unchanged when validation fails.
	        return BrokenRules.Any() ? view : _demandViewRepository.Update(executionContext, view);
        }
	}
}
