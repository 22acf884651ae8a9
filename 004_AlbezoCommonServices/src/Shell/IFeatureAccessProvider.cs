/*
 * Declares filtering profile and list-view configuration models by execution context, each
 * returning a model of the same type.
 */
namespace Albezo.CommonServices.Shell
{
    using Albezo.WebApi.Models.Shell;
    using Framework;

    public interface IFeatureAccessProvider
    {
        ProfileConfigurationModel Filter(IExecutionContext executionContext, ProfileConfigurationModel root);

        ListViewConfigurationModel Filter(IExecutionContext executionContext, ListViewConfigurationModel root);
    }
}
