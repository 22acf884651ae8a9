/*
 * Enumerates token schemes; Unknown is minus one, so the zero default is CPSession.
 */
namespace Albezo.CommonServices.WebApi.TokenManager
{
    public enum TokenSchemes
    {
        Unknown = -1,

        CPSession = 0,

        OData = 1
    }
}
