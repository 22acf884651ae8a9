/*
 * A settable copy of a claim's type, issuers, value and value type, returned through IClaimInfo.
 */
using System;

namespace Albezo.CommonServices.SSO
{
	public class ClaimInfo : IClaimInfo
	{
		public string ClaimType { get; set; }
		public string Issuer { get; set; }
		public string OriginalIssuer { get; set; }
		public string Value { get; set; }
		public string ValueType { get; set; }

		#region Constructors

		private ClaimInfo()
		{ }

		/// <summary>
		/// Internal, so only this assembly creates instances; SSOUtility.GetSSOClaim fills one from
		/// the current UPN claim.
		/// </summary>
		internal ClaimInfo(string claimType, string issuer, string originalIssuer, string value, string valueType)
		{
			ClaimType = claimType;
			Issuer = issuer;
			OriginalIssuer = originalIssuer;
			Value = value;
			ValueType = valueType;
		}
		#endregion
	}
}
