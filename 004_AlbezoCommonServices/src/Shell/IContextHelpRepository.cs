/*
 * Declares an asynchronous read of context help models, with no parameters.
 */
namespace Albezo.CommonServices.Shell
{
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using Albezo.WebApi.Models.Shell;

    public interface IContextHelpRepository
    {
        Task<IEnumerable<ContextHelpModel>> Get();
    }
}
