/*
 * Declares asynchronously reading application lock settings.
 */
using System.Threading.Tasks;
using Albezo.WebApi.Models.Shell;

namespace Albezo.CommonServices.Shell
{
    public interface IApplicationLockRepository
    {
        Task<ApplicationLockSettingsModel> Get();
    }
}
