/*
 * Produces the list view configuration for a shell container in a fixed order. Get first checks
 * its arguments, and RawGet then fetches the context help entries and turns the one for that
 * container into a help URL. A switch then picks the configuration class for the container and
 * builds it with that URL. Get passes the built model, together with the execution context, to the
 * feature access provider's Filter and returns whatever Filter returns.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shell;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.ProfileConfiguration
{
    public class ListViewConfigurationProvider : IListViewConfigurationProvider
    {
        #region private fields

        private readonly IContextHelpRepository _contextHelpRepository;
        private readonly IFeatureAccessProvider _featureAccessProvider;

        #endregion

        #region ctor

        public ListViewConfigurationProvider(IFeatureAccessProvider featureAccessProvider, IContextHelpRepository contextHelpRepository)
        {
            _featureAccessProvider = featureAccessProvider ?? throw new ArgumentNullException(nameof(featureAccessProvider));
            _contextHelpRepository = contextHelpRepository ?? throw new ArgumentNullException(nameof(contextHelpRepository));
        }

        #endregion

        #region IListViewConfigurationProvider

        public async Task<ListViewConfigurationModel> Get(IExecutionContext executionContext, Albezo.WebApi.Models.Shell.Container container)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // Rejects values that name no enum member, such as a cast integer; a named member
            // missing from RawGet's switch still passes here and reaches the switch's default
            // case.
            if (!Enum.IsDefined(container.GetType(), container))
            {
                throw new ArgumentOutOfRangeException(nameof(container), nameof(container));
            }

            // Filtering happens only after the raw model is fully built, so every configuration
            // class returns its complete model and relies on this step for any per-context
            // adjustment.
            return _featureAccessProvider.Filter(
                executionContext,
                await RawGet(container, 
                    executionContext, 
                    _contextHelpRepository));
        }

        #endregion

        #region private methods

        private async Task<ListViewConfigurationModel> RawGet(Albezo.WebApi.Models.Shell.Container container, 
            IExecutionContext executionContext,
            IContextHelpRepository contextHelpRepository)
        {
            // The help path is resolved before the switch for every container, so the repository
            // is queried even for Tokens, whose configuration does not use the path.
            var contextHelpPath = await GetContextHelpPath(container, executionContext, contextHelpRepository);

            switch (container)
            {
                case Albezo.WebApi.Models.Shell.Container.Contracts:
                    return new ContractsConfiguration(contextHelpPath).Get();
                case Albezo.WebApi.Models.Shell.Container.Customers:
                    return new CustomersConfiguration(contextHelpPath).Get();
                case Albezo.WebApi.Models.Shell.Container.Invoices:
                    return new InvoicesConfiguration(contextHelpPath).Get();
                case Albezo.WebApi.Models.Shell.Container.Opportunities:
                    return new OpportunitiesConfiguration(contextHelpPath).Get();
                case Albezo.WebApi.Models.Shell.Container.Projects:
                    return new ProjectsConfiguration(contextHelpPath).Get();
                case Albezo.WebApi.Models.Shell.Container.Requests:
                    return new RequestsConfiguration(contextHelpPath).Get();
                // Tokens is the only case built without a help path.
                case Albezo.WebApi.Models.Shell.Container.Tokens:
                    return new TokensConfiguration().Get();
                default:
                    throw new ArgumentOutOfRangeException(nameof(container), container, null);
            }
        }

        private async Task<string> GetContextHelpPath(Albezo.WebApi.Models.Shell.Container container, IExecutionContext  executionContext, IContextHelpRepository contextHelpRepository)
        {
            var contextHelps = await contextHelpRepository.Get();
            // If several entries match, the first one wins; if none match, a placeholder with an
            // empty LinkInfo is used so the code below never sees null.
            var contextHelp = contextHelps.FirstOrDefault(x => x.Container == container) ??
                              new ContextHelpModel {Container = container, LinkInfo = string.Empty};

            // An empty or null LinkInfo adds no fragment, so the URL then ends at Albezo_Help.htm.
            var path = string.IsNullOrEmpty(contextHelp.LinkInfo) ? string.Empty : $"#cshid={contextHelp.LinkInfo}";

            // The path is built from the company profile and language, for example
            // "/help/Desktop/{profile}/{language}/Albezo_Help.htm#cshid=X".
            return $"/help/Desktop/{executionContext.CompanyProfile}/{executionContext.Language}/Albezo_Help.htm{path}";
        }

        #endregion
    }
}
