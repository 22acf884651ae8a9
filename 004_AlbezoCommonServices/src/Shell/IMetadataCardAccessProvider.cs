/*
 * Declares filtering a profile configuration model by a container.
 */
namespace Albezo.CommonServices.Shell
{
    using Albezo.WebApi.Models.Shell;

    public interface IMetadataCardAccessProvider
    {
        ProfileConfigurationModel Filter(ProfileConfigurationModel config, Container container);
    }
}
