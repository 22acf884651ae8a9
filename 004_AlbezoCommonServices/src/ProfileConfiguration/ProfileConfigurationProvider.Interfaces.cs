/*
 * Declares the matching pair for profile configuration: a plain getter, and a synchronous provider
 * taking execution context and container.
 */
namespace Albezo.CommonServices.ProfileConfiguration
{
    using Albezo.WebApi.Models.Shell;
    using Framework;

    public interface IProfileConfiguration
    {
        ProfileConfigurationModel Get();
    }

    public interface IProfileConfigurationProvider
    {
        ProfileConfigurationModel Get(IExecutionContext executionContext, Container container);
    }
}
