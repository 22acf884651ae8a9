/*
 * Declares reading the SSO claim and login id, optionally with a hash.
 */
namespace Albezo.CommonServices.SSO
{
    public interface ISSOUtility
    {
        IClaimInfo GetSSOClaim();

        string GetSSOLoginID(bool includeHash = false);
    }
}
