/*
 * Shared SSO constants: SAML and WS-Federation identifiers, plus the appSettings key names under
 * which SSO settings are configured. The SSO.* strings are keys, not values; code reads the
 * configured value with them, as RSASessionSecurityTokenHandler does with
 * WebConfigurationManager.AppSettings.
 */
using System;

namespace Albezo.CommonServices.SSO
{
	public static class Common
	{

		// The SAML 1.0 password authentication method
		public const string SamlAuthenticationStatement = "urn:oasis:names:tc:SAML:1.0:am:password";
		// The authentication type for the passive client
		public static readonly string SamlAuthenticationStatementPassword = @"urn:oasis:names:tc:SAML:1.0:am:password";

		// The namespace for WS Federation
		public const string WSFederationNamespace = "http://docs.oasis-open.org/wsfed/federation/200706";

		/// <summary>
		/// Built once when the class is first used: the SAML 2.0 protocol namespace and the
		/// HTTP-POST and HTTP-Redirect binding identifiers.
		/// </summary>
		public static readonly Uri Saml20Protocol = new Uri("urn:oasis:names:tc:SAML:2.0:protocol");
		public static readonly Uri HttpPost = new Uri("urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST");
		public static readonly Uri HttpRedirect = new Uri("urn:oasis:names:tc:SAML:2.0:bindings:HTTP-Redirect");




		/// <summary>
		/// Keys into appSettings; changing one of these strings changes which configuration entry
		/// is read.
		/// </summary>
		public const string EncryptingCertificateName = "SSO.EncryptingCertificateName";
		public const string SigningCertificateName = "SSO.SigningCertificateName";
		public const string STSName = "SSO.STSName";
		public const string WS2007FederationHttpBinding_IssuerAddress = "SSO.WS2007FederationHttpBinding.IssuerAddress";
		public const string WS2007FederationHttpBinding_ServicePrincipalName = "SSO.WS2007FederationHttpBinding.ServicePrincipalName";
		public const string ISAPIHeader = "SSO.ISAPIHeader";
		public const string ISAPIMode = "SSO.ISAPIMode";


		// Settings for the SAML Passive client
		public const string SAMLIdentityProvider = "SSO.SAMLIdentityProvider";
		public const string SAMLIdentityProviderSigningKey = "SSO.SAMLIdentityProviderSigningKey";
		public const string SAMLIdentityProviderType = "SSO.SAMLIdentityProviderType";
		public const string SAMLIssuer = "SSO.SAMLIssuer";
		/// <summary>
		/// Its value must equal the cookie certificate's full subject name, because
		/// SSOUtility.GetCertificate compares the whole name, ignoring case.
		/// </summary>
		public const string RSACookieTransformCertificateName = "SSO.RSACookieTransformCertificateName";
	}
}
