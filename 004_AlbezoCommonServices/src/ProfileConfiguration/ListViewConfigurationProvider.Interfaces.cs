/*
 * Declares two list-view configuration sources: one returns the model directly, the other returns
 * it asynchronously given an execution context and container.
 */
namespace Albezo.CommonServices.ProfileConfiguration
{
    using System.Threading.Tasks;
    using Albezo.WebApi.Models.Shell;
    using Framework;

    public interface IListViewConfiguration
    {
        ListViewConfigurationModel Get();
    }

    public interface IListViewConfigurationProvider
    {
        Task<ListViewConfigurationModel> Get(IExecutionContext executionContext, Container container);
    }
}
