/*
 * A session token handler whose cookies are compressed, RSA-encrypted and RSA-signed with one
 * LocalMachine certificate. That certificate is named in appSettings and is loaded once for the
 * whole AppDomain. Every handler instance shares the same transform list.
 */
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Web.Configuration;
using System.IdentityModel;
using System.IdentityModel.Tokens;

namespace Albezo.CommonServices.SSO
{
    public class RSASessionSecurityTokenHandler : SessionSecurityTokenHandler
    {


        private static List<CookieTransform> cookieTransforms;

        /// <summary>
        /// If GetCertificate throws here because no certificate or more than one matches, the type
        /// fails to initialize and every later construction throws TypeInitializationException.
        /// </summary>
        static RSASessionSecurityTokenHandler()
        {
            X509Certificate2 cookieCert = SSOUtility.GetCertificate(StoreName.My, StoreLocation.LocalMachine, WebConfigurationManager.AppSettings[Common.RSACookieTransformCertificateName]);

            // WIF applies these in list order when writing a cookie and in reverse when reading
            // it, so data is deflated before it is encrypted.
            cookieTransforms = new List<CookieTransform>(new CookieTransform[]
                       {
                            new DeflateCookieTransform(),
                            new RsaEncryptionCookieTransform(cookieCert),
                            new RsaSignatureCookieTransform(cookieCert)
                       });

        }

        public RSASessionSecurityTokenHandler()
            : base(cookieTransforms.AsReadOnly())
        {
        }
    }
}
