/*
 * Static helpers for the SSO layer. They read AuthenticationType and SSO.ClaimType from
 * appSettings with defaults and cache them, and they pull claims from ClaimsPrincipal.Current.
 * They also build a login id with an optional HMAC tag, look up certificates by exact subject name
 * and load X509Data from XML signatures. The claim-reading methods swallow exceptions and return
 * an empty string or null.
 */
using System;
using System.Security.Claims;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Web;
using System.Web.Configuration;
using System.Xml;

using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;
using System.Linq;
using ClaimTypes = System.IdentityModel.Claims.ClaimTypes;

namespace Albezo.CommonServices.SSO
{
    public class SSOUtility : ISSOUtility
    {

        #region Private final.
        private static string m_AuthenticationType;
        private static string m_SSOClaimType;
        #endregion

        #region Public Properties.
        public static string AuthenticationType
        {
            get
            {
                // Cached in a static field after the first read, so later appSettings edits are
                // not seen. A missing or empty setting gives "AppAuth".
                if (string.IsNullOrEmpty(m_AuthenticationType))
                {
                    if (string.IsNullOrEmpty(WebConfigurationManager.AppSettings["AuthenticationType"]))
                        m_AuthenticationType = "AppAuth";
                    else
                        m_AuthenticationType = WebConfigurationManager.AppSettings["AuthenticationType"];
                }

                return m_AuthenticationType;
            }
        }

        public static bool IsSSO
        {
            get
            {
                // "SSO", "sso" and "Sso" all select SSO mode.
                return string.Equals(AuthenticationType, "sso", StringComparison.InvariantCultureIgnoreCase);
            }
        }

        public static string SSOClaimType
        {
            get
            {
                // Falls back to the UPN claim type when SSO.ClaimType is unset, and is cached the
                // same way as AuthenticationType.
                if (string.IsNullOrEmpty(m_SSOClaimType))
                {
                    if (string.IsNullOrEmpty(WebConfigurationManager.AppSettings["SSO.ClaimType"]))
                        m_SSOClaimType = ClaimTypes.Upn;
                    else
                        m_SSOClaimType = WebConfigurationManager.AppSettings["SSO.ClaimType"];
                }

                return m_SSOClaimType;
            }
        }
    #endregion

    #region Public Static Members.
    /// <summary>
    /// Attempt to parse the credential from the user's SSO token. If SSO is not in use or the token
    /// cannot be read, an empty string is returned; if the claim is not found, null is returned.
    /// </summary>
    /// <returns></returns>
    public static string SSOCredential()
        {

            // Starts empty, so the empty result covers both non-SSO mode and an exception thrown
            // before the assignment, such as a null ClaimsPrincipal.Current.
            String credential = string.Empty;

            try
            {
                if (IsSSO)
                {
                    ClaimsPrincipal principle = ClaimsPrincipal.Current;
                    credential = principle.Claims.Where(c => c.Type == SSOClaimType).Select(c => c.Value).FirstOrDefault();
                    
                }
            }
            catch (Exception)
            {
                // do nothing and return string.Empty
            }

            return credential;
        }

        /// <summary>
        /// Always reads the UPN claim, not SSOClaimType.
        /// </summary>
        public string GetSSOLoginID(bool includeHash = false)
        {
            try
            {
                var ssoLoginId = ClaimsPrincipal.Current.Claims
                    .Where(c => c.Type == ClaimTypes.Upn)
                    .Select(c => c.Value)
                    .FirstOrDefault() ?? string.Empty;

                ssoLoginId = ssoLoginId.Replace(@"\", @"\\").ToUpper();

                if (!includeHash)
                    return ssoLoginId;

                // The HMAC key comes from string.GetHashCode, which the runtime does not promise
                // to keep across processes or platforms, so tags can be compared only within the
                // same runtime setup.
                var hashBase = ssoLoginId.GetHashCode().ToString();
                var reversedLoginId = new string(ssoLoginId.Reverse().ToArray());
                var secondLayerHash = hashBase.GetHashCode().ToString();

                // Take the current static key and the concatenated hashes
                // and make sure the string is at most 64 characters long.
                var saltValue = new string(($"HMAC_KEY_PLACEHOLDER{hashBase}{secondLayerHash}{reversedLoginId}")
                    .Where((x, i) => i < 64).ToArray());

                // The key is the UTF-8 bytes of the salt string of at most 64 characters, and the
                // hashed message is the upper-cased login id itself.
                using (var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(saltValue)))
                {
                    // The result is the login id, a pipe and the 44-character Base64 text of the
                    // 32-byte HMAC-SHA256, e.g. "DOM\\USER|" followed by 44 characters.
                    return $"{ssoLoginId}|{Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes($"{string.Join(string.Empty, ssoLoginId)}")))}";
                }                
            }
            catch (Exception)
            {
                return string.Empty;
            }

        }

        public IClaimInfo GetSSOClaim()
        {
            try
            {
                // With no UPN claim, ssoClaim is null and the next line throws, which the catch
                // turns into a null result.
                Claim ssoClaim = ClaimsPrincipal.Current.Claims.Where(c => c.Type == ClaimTypes.Upn).FirstOrDefault();

                return new ClaimInfo(ssoClaim.Type, ssoClaim.Issuer, ssoClaim.OriginalIssuer, ssoClaim.Value, ssoClaim.ValueType);
            }
            catch (Exception)
            {
                return null;
            }

        }

        /// <summary>
        /// Retrieves a certificate from the specified store and location that matches the subject name
        /// If more than one is found with the same or no subject name. Then an exception is thrown.
        /// </summary>
        /// <param name="name">Storre.</param>
        /// <param name="location">Location.</param>
        /// <param name="subjectName">Subject Name</param>
        /// <returns></returns>
        public static X509Certificate2 GetCertificate(StoreName name, StoreLocation location, string subjectName)
        {
            // The store is opened before the try block, so a failure in Open leaves nothing to
            // close.
            X509Store store = new X509Store(name, location);
            X509Certificate2Collection certCollection = null;

            store.Open(OpenFlags.ReadOnly);
            try
            {
                X509Certificate2 certificate = null;
                certCollection = store.Certificates;
                for (int i = 0; i < certCollection.Count; i++)
                {
                    X509Certificate2 findCert = certCollection[i];
                    // Matches the whole distinguished name ignoring case, e.g. "CN=App" does not
                    // match "CN=App, O=X". A null subjectName throws here, after which the store
                    // is still closed.
                    if (findCert.SubjectName.Name.ToLower() == subjectName.ToLower())
                    {
                        if (certificate != null)
                            throw new ApplicationException(string.Format("There are multiple certificates for subject Name {0}", subjectName));
                        else
                            certificate = new X509Certificate2(findCert);
                    }
                }

                if (certificate == null)
                    throw new ApplicationException(string.Format("No certificate was found for subject Name {0}", subjectName));

                return certificate;
            }
            finally
            {
                if (certCollection != null)
                {
                    // Resets every certificate the store returned to release its resources before
                    // the store is closed.
                    for (int i = 0; i < certCollection.Count; i++)
                        certCollection[i].Reset();

                }
                store.Close();
            }

        }

        public static void ErrorRedirect(HttpResponse response, Exception ex)
        {
            // The exception goes through the "SSO Policy" configured in Enterprise Library before
            // the redirect, and the method ignores the bool that HandleException returns.
            ExceptionPolicy.HandleException(ex, "SSO Policy");
            string url = string.Format("~/Error.aspx?SSOError={0}", HttpUtility.UrlEncode(ex.Message));
            // Passing false leaves the response running, so the caller's code keeps executing
            // after this call.
            response.Redirect(url, false);
        }
        #endregion

        /// <summary>
        /// https://msdn.microsoft.com/en-us/library/w9zz56w7.aspx
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        public static KeyInfoX509Data GetKeyInfoX509Data(System.Xml.XmlElement element)
        {
            // Without a namespace manager this XPath matches only an X509Data element in no
            // namespace, searched from the document root rather than from element. If none is
            // found, LoadXml is given null and throws.
            XmlElement cert = element.SelectSingleNode("//X509Data") as XmlElement;

            KeyInfoX509Data keyinfo = new KeyInfoX509Data();
            keyinfo.LoadXml(cert);
            return keyinfo;

        }

        /// <summary>
        /// Retrieve keys and certificates from a signature.
        /// https://msdn.microsoft.com/en-us/library/ms316155.aspx#Collect
        /// </summary>
        /// <param name="element"></param>
        /// <param name="namespacePrefix"></param>
        /// <param name="namespaceUri"></param>
        /// <returns></returns>
        public static KeyInfoX509Data GetKeyInfoX509Data(System.Xml.XmlElement element, string namespacePrefix, string namespaceUri)
        {


            XmlNamespaceManager nsmgr = new XmlNamespaceManager(element.OwnerDocument.NameTable);
            nsmgr.AddNamespace(namespacePrefix, namespaceUri);

            // The search covers the whole owner document and takes only the first X509Data found.
            XmlElement cert = element.SelectSingleNode(string.Format("//{0}:X509Data",namespacePrefix), nsmgr) as XmlElement; 

            KeyInfoX509Data keyinfo = new KeyInfoX509Data();
            keyinfo.LoadXml(cert);
            return keyinfo;

        }


    }
}
