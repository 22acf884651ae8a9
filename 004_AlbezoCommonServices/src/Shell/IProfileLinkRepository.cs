/*
 * Declares an asynchronous read of profile links, with no parameters.
 */
namespace Albezo.CommonServices.Shell
{
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using Albezo.WebApi.Models.Shell;

    public interface IProfileLinkRepository
    {
        Task<IEnumerable<ProfileLinkModel>> Get();
    }
}
