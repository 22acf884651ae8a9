/*
 * Pairs a container with link information for context help.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class ContextHelpModel
    {
        public Container Container { get; set; }

        public string LinkInfo { get; set; }
    }
}
