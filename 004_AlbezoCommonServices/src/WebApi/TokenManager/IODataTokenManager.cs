namespace Albezo.CommonServices.WebApi.TokenManager
{
    /// <summary>
    /// The token manager of stored OData tokens (schemes OData, 'A').
    /// </summary>
    [System.CLSCompliant(false)]
    public interface IODataTokenManager : ITokenManager
    {
    }
}
