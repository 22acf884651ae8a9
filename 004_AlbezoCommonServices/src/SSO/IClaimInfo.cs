/*
 * Declares a claim's type, issuer, original issuer, value and value type, all settable strings.
 */
namespace Albezo.CommonServices.SSO
{
    public interface IClaimInfo
    {
        string ClaimType { get; set; }

        string Issuer { get; set; }

        string OriginalIssuer { get; set; }

        string Value { get; set; }

        string ValueType { get; set; }
    }
}
