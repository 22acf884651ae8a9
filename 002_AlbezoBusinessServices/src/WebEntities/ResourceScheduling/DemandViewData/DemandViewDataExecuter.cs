/*
 * Gathers resource demand rows from data providers for a view. The controller picks the providers,
 * and each provider is called with the view's visible columns and the incoming demand models. All
 * calls run at once, and their results are concatenated into one list. GetAsync covers the general
 * demand types read from the repository, and GetResourceAsync covers the resource column group
 * provider.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData
{
	public class DemandViewDataExecuter : IDemandViewDataExecuter
	{
		private readonly IDemandViewDataController _demandViewDataController;
		private readonly IDemandViewDataExecuterRepository _demandViewDataExecuterRepository;

		public DemandViewDataExecuter(IDemandViewDataExecuterRepository demandViewDataExecuterRepository, IDemandViewDataController demandViewDataController)
		{
			demandViewDataExecuterRepository.ArgumentIsNotNull(nameof(demandViewDataExecuterRepository));
			demandViewDataController.ArgumentIsNotNull(nameof(demandViewDataController));

			_demandViewDataExecuterRepository   = demandViewDataExecuterRepository;
			_demandViewDataController           = demandViewDataController;
		}
		public async Task<IEnumerable<ResourceDemandModel>> GetAsync(IExecutionContext executionContext, DemandViewModel viewModel, IEnumerable<ResourceDemandModel> demandModels)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			viewModel.ArgumentIsNotNull(nameof(viewModel));
			demandModels.ArgumentIsNotNull(nameof(demandModels));

			var entities = new List<ResourceDemandModel>();

			// Each early exit returns an empty list rather than null: when there are no demand
			// models, no stored demand types, or no provider for any of those types.
			if(!demandModels.Any())
			{
				return entities;
			}

			var demandTypes = _demandViewDataExecuterRepository.Get(executionContext);
			if(!demandTypes.Any())
			{
				return entities;
			}

			var dataProviders = _demandViewDataController.GetDataProviders(executionContext, viewModel, demandTypes, demandModels);
			if(!dataProviders.Any())
			{
				return entities;
			}

			var columns = viewModel.Columns.Where(x => !x.IsHidden).ToList();
			// The Select is lazy. WhenAll enumerates it once, which is when each provider's
			// GetAsync is started, so all providers run concurrently.
			var tasks = dataProviders.Select(x => x.GetAsync(executionContext, columns, demandModels));

			try
			{
				// WhenAll keeps the order of the tasks, so rows are appended provider by provider
				// in the order the controller returned them.
				foreach(var demands in await System.Threading.Tasks.Task.WhenAll(tasks).ConfigureAwait(false))
				{
					entities.AddRange(demands);
				}

				return entities;
			}
			catch(Exception ex)
			{
				// An AggregateException is flattened so nested inner exceptions appear at one
				// level. Any other exception is thrown again as it is.
				throw (ex as AggregateException)?.Flatten() ?? ex;
			}
		}

		public async Task<IEnumerable<ResourceDemandModel>> GetResourceAsync(IExecutionContext executionContext, DemandViewModel viewModel, IEnumerable<ResourceDemandModel> demandModels)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			viewModel.ArgumentIsNotNull(nameof(viewModel));

			var entities = new List<ResourceDemandModel>();

			// Unlike GetAsync, this reads no demand types and does not check demandModels before
			// passing it to the provider.
			var dataProviders = _demandViewDataController.GetResourceDataProviders();
			if(!dataProviders.Any())
			{
				return entities;
			}

			var columns = viewModel.Columns.Where(x => !x.IsHidden).ToList();
			var tasks = dataProviders.Select(x => x.GetAsync(executionContext, columns, demandModels));

			try
			{
				foreach(var demands in await System.Threading.Tasks.Task.WhenAll(tasks).ConfigureAwait(false))
				{
					entities.AddRange(demands);
				}

				return entities;
			}
			catch(Exception ex)
			{
				throw (ex as AggregateException)?.Flatten() ?? ex;
			}
		}
	}
}
