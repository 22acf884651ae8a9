/*
 * Declares caption processing for list-view, profile and profile-action configuration models,
 * returning nothing.
 */
namespace Albezo.CommonServices.Shell
{
    using Albezo.WebApi.Models.Shell;

    public interface ICaptionProvider
    {
        void ProcessCaptions(ListViewConfigurationModel root);

        void ProcessCaptions(ProfileConfigurationModel root);

        void ProcessCaptions(ProfileActionConfigModel root);
    }
}
