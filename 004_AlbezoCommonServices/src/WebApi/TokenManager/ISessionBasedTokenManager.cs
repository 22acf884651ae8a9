namespace Albezo.CommonServices.WebApi.TokenManager
{
    /// <summary>
    /// The token manager of application sessions (schemes CPSession, 'W', 'M', 'O').
    /// </summary>
    [System.CLSCompliant(false)]
    public interface ISessionBasedTokenManager : ITokenManager
    {
    }
}
