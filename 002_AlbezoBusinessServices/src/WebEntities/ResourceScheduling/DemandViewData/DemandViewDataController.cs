/*
 * Chooses which demand view data providers take part in building a view by matching the injected
 * providers to requested demand types through ProviderDemandType. GetDataProviders serves the
 * general path and GetResourceDataProviders the resource column group path. Both take the first
 * provider that matches a type.
 */
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataProviders;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData
{
	public class DemandViewDataController : IDemandViewDataController
	{
		private readonly IConnectionProvider _connectionProvider;
		private readonly IDemandViewSubProviderFactory _demandViewSubProviderFactory;
		private readonly IEnumerable<IDemandViewDataProvider> _providers;

		public DemandViewDataController(IConnectionProvider connectionProvider, IDemandViewSubProviderFactory demandViewSubProviderFactory, IEnumerable<IDemandViewDataProvider> providers)
		{
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			demandViewSubProviderFactory.ArgumentIsNotNull(nameof(demandViewSubProviderFactory));
			providers.ArgumentIsNotNull(nameof(providers));

			_connectionProvider            = connectionProvider;
			_demandViewSubProviderFactory  = demandViewSubProviderFactory;
			_providers                     = providers;
		}
		
		public IEnumerable<IDemandViewDataProvider> GetDataProviders(IExecutionContext executionContext, DemandViewModel viewModel, IEnumerable<DemandType> demandTypes, IEnumerable<ResourceDemandModel> demandModels)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			viewModel.ArgumentIsNotNull(nameof(viewModel));
			demandTypes.ArgumentIsNotNull(nameof(demandTypes));
			demandModels.ArgumentIsNotNull(nameof(demandModels));

			var dataProviders = new List<IDemandViewDataProvider>();

			// Nothing is worth loading when there are no demand types, no visible column or no
			// demand models, so an empty list is returned early.
			if(!demandTypes.Any() || !viewModel.Columns.Any(x => !x.IsHidden) || !demandModels.Any())
			{
				return dataProviders;
			}
			
			if(demandTypes.Any())
			{
				// Each type adds the first provider of that type, or null when none matches, and
				// duplicate types add the same provider again. For example, types [A, B, A] with a
				// provider only for A give [pA, null, pA], which the filter below turns into [pA,
				// pA].
				demandTypes.ToList().ForEach(d => dataProviders.Add(_providers.FirstOrDefault(p => p.ProviderDemandType == d)));
			}

			return dataProviders.Where(p => p != null);
		}
		
		public IEnumerable<IDemandViewDataProvider> GetResourceDataProviders()
		{
			// The list always holds exactly one element, which is null when no ResourceColumnGroup
			// provider is registered.
			return new List<IDemandViewDataProvider>
			{
				_providers.FirstOrDefault(p => p.ProviderDemandType == DemandType.ResourceColumnGroup),
			};
		}
	}
}
