/*
 * Declares reading a map from one integer code to another.
 */
namespace Albezo.CommonServices.Shared
{
    using System.Collections.Generic;
    using Albezo.CommonServices.Shell;

    public interface IErrorCodeMapRepository
    {
        IDictionary<int, int> Get();
    }
}
