/*
 * Tests the SSO utility that reads the UPN claim of Thread.CurrentPrincipal, the session token
 * cache built on CPCache, and the RSA cookie transforms with their certificate lookup. The tests
 * change the thread principal and the X509 stores, which is why test parallelization is turned off
 * for the assembly. Certificates come from .pfx files in the test folder and are added to a store
 * only for the length of one action. Their private keys go into the key container the store looks
 * up, and are deleted afterwards.
 */
using System;
using System.IdentityModel;
using System.IdentityModel.Tokens;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Claims;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Xml;
using Xunit;
using ClaimTypes = System.IdentityModel.Claims.ClaimTypes;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Albezo.CommonServices.SSO.Tests
{
    public class SSOUtilityTests
    {
        /// <summary>
        /// A non-empty authentication type makes the identity authenticated, and the principal
        /// replaces any set by an earlier test.
        /// </summary>
        private static void SignIn(params Claim[] claims) =>
            Thread.CurrentPrincipal = new ClaimsPrincipal(new ClaimsIdentity(claims, "Federation"));

        [Fact]
        public void SSOFactoryLoadsTheUtilityThatReadsTheUpnClaim()
        {
            // The e-mail claim is there to show the utility picks the UPN claim and ignores
            // others.
            SignIn(new Claim(ClaimTypes.Upn, @"corp\jsmith", ClaimValueTypes.String, "https://sts.test"), new Claim(ClaimTypes.Email, "j@corp.test"));

            ISSOUtility sso = SSOFactory.CreateSSOUtility();

            Assert.IsType<SSOUtility>(sso);
            // The login id is upper-cased with its backslash doubled: corp\jsmith gives
            // CORP\\JSMITH, which here is a verbatim string with two backslashes.
            Assert.Equal(@"CORP\\JSMITH", sso.GetSSOLoginID());
            IClaimInfo claim = sso.GetSSOClaim();
            // The claim keeps its type, issuer and value exactly as issued, with no case change or
            // escaping.
            Assert.Equal(new[] { ClaimTypes.Upn, "https://sts.test", @"corp\jsmith" }, new[] { claim.ClaimType, claim.Issuer, claim.Value });
            Assert.True(SSOUtility.IsSSO);
            // SSOCredential returns the raw UPN value, not the escaped login id.
            Assert.Equal(@"corp\jsmith", SSOUtility.SSOCredential());
        }

        [Fact]
        public void TheHashedLoginIdCarriesAnHmacOfTheLogin()
        {
            SignIn(new Claim(ClaimTypes.Upn, "ann@corp.test"));
            // With true, the login id becomes "LOGIN|hash", the upper-cased login followed by a
            // Base64 HMAC.
            string first = new SSOUtility().GetSSOLoginID(true);
            SignIn(new Claim(ClaimTypes.Upn, "bob@corp.test"));
            string other = new SSOUtility().GetSSOLoginID(true);

            string[] parts = first.Split('|');
            Assert.Equal("ANN@CORP.TEST", parts[0]);
            Assert.Equal(32, Convert.FromBase64String(parts[1]).Length);   // HMAC-SHA256
            SignIn(new Claim(ClaimTypes.Upn, "ann@corp.test"));
            // A new instance gives the same string for the same login, so the HMAC key does not
            // vary per instance, while another login gives another hash.
            Assert.Equal(first, new SSOUtility().GetSSOLoginID(true));
            Assert.NotEqual(parts[1], other.Split('|')[1]);
        }

        [Fact]
        public void WithoutAUpnClaimTheLoginIsEmptyAndThereIsNoClaim()
        {
            SignIn(new Claim(ClaimTypes.Email, "j@corp.test"));
            var sso = new SSOUtility();

            // Without a UPN claim the login is empty, and both the claim and the credential are
            // null.
            Assert.Equal(string.Empty, sso.GetSSOLoginID());
            Assert.Null(sso.GetSSOClaim());
            Assert.Null(SSOUtility.SSOCredential());
        }
    }

    public class SessionSecurityTokenCacheTests
    {
        [Fact]
        public void TokensAreKeptInTheSingleSignOnRegionByContextId()
        {
            var principal = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Upn, "ann@corp.test") }, "Federation"));
            var token = new SessionSecurityToken(principal, new UniqueId(), "ctx", "endpoint", DateTime.UtcNow, DateTime.UtcNow.AddHours(2),
                new InMemorySymmetricSecurityKey(new byte[32]));
            // The key's endpoint differs from the one used later at 452, showing lookups go by
            // context id alone.
            var key = new SessionSecurityTokenCacheKey("endpoint", token.ContextId, null);
            var cache = new CPSessionSecurityTokenCache();

            cache.AddOrUpdate(key, token, DateTime.UtcNow.AddHours(2));

            Assert.Same(token, cache.Get(key));
            // Tokens are stored in CPCache.MemCache under the context id's string form, in the
            // SingleSignOn region.
            Assert.Same(token, CPCache.MemCache<SessionSecurityToken>.CacheGet(token.ContextId.ToString(), CPCache.CacheRegion.SingleSignOn));
            // Another cache object of the same server sees it: the tokens are not held by the instance.
            Assert.Same(token, new CPSessionSecurityTokenCache().Get(new SessionSecurityTokenCacheKey("other", token.ContextId, null)));

            // Removing through the key removes the shared cache entry.
            cache.Remove(key);
            Assert.Null(cache.Get(key));
        }

        [Fact]
        public void ANullKeyIsRefusedOnStoreAndIgnoredOtherwise()
        {
            var cache = new CPSessionSecurityTokenCache();

            // Only the store refuses a null key; Get gives null and Remove does nothing, while the
            // bulk operations are not supported at all.
            Assert.Throws<ArgumentNullException>(() => cache.AddOrUpdate(null, null, DateTime.UtcNow));
            Assert.Null(cache.Get(null));
            cache.Remove(null);
            Assert.Throws<NotSupportedException>(() => cache.GetAll("endpoint", new UniqueId()));
            Assert.Throws<NotSupportedException>(() => cache.RemoveAll("endpoint"));
        }
    }

    public class RsaCookieTransformTests
    {
        private const string Subject = "CN=Albezo SSO Tests";

        /// <summary>
        /// The storage flags decide whether the private key can be exported, which KeyPair needs.
        /// </summary>
        private static X509Certificate2 Pfx(string name, X509KeyStorageFlags flags) =>
            new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), "secret", flags);

        // The certificate alone, without its private key.
        private static X509Certificate2 Cer(string name) => new X509Certificate2(Pfx(name, X509KeyStorageFlags.DefaultKeySet).RawData);

        /// <summary>
        /// Adds the certificates to the My store at the given location, runs the action, and then
        /// removes them even if the action fails. Certificates with private keys first get their
        /// key pair placed by KeyPair, and those containers are deleted in the finally block.
        /// </summary>
        private static void InStore(StoreLocation location, X509Certificate2[] certificates, Action action)
        {
            var store = new X509Store(StoreName.My, location);
            store.Open(OpenFlags.ReadWrite);
            var keys = certificates.Where(c => c.HasPrivateKey).Select(c => KeyPair(c, location)).ToList();
            try
            {
                foreach (var certificate in certificates) store.Add(certificate);
                action();
            }
            finally
            {
                foreach (var certificate in certificates) store.Remove(certificate);
                store.Close();
                foreach (var key in keys)
                {
                    // Opening the same container with PersistKeyInCsp false and calling Clear
                    // deletes the persisted key pair.
                    using (var rsa = new RSACryptoServiceProvider(key)) { rsa.PersistKeyInCsp = false; rsa.Clear(); }
                }
            }
        }

        /// <summary>
        /// Mono's store does not keep the private key of a certificate it adds: it looks for a key pair
        /// container named by the hex SHA-256 hash (the certificate's signature hash) of the certificate's
        /// to-be-signed part. The key is put there, as on a machine where the certificate was installed
        /// with its key.
        /// </summary>
        private static CspParameters KeyPair(X509Certificate2 certificate, StoreLocation location)
        {
            byte[] raw = certificate.RawData;
            // raw[0] is the outer SEQUENCE tag, so reading starts at its length bytes.
            int i = 1;
            Length(raw, ref i);
            // start is the tag byte of the to-be-signed part. With outer bytes 30 82 03 10
            // followed by 30 82 02 F8, start is 4 and i then moves to 5.
            int start = i++;
            // Reading 82 02 F8 gives 760 and leaves i at 8, so end is 768 and the copy spans 764
            // bytes, tag and length included.
            int end = Length(raw, ref i) + i;
            byte[] toBeSigned = new byte[end - start];
            Buffer.BlockCopy(raw, start, toBeSigned, 0, toBeSigned.Length);

            // BitConverter gives uppercase hex with dashes, and removing the dashes gives the
            // 64-character container name.
            var key = new CspParameters { KeyContainerName = BitConverter.ToString(SHA256.Create().ComputeHash(toBeSigned)).Replace("-", string.Empty) };
            // A LocalMachine certificate needs its key in the machine key store, and CurrentUser
            // uses the default user store.
            if (location == StoreLocation.LocalMachine) key.Flags = CspProviderFlags.UseMachineKeyStore;
            using (var rsa = new RSACryptoServiceProvider(key))
            {
                // Imported first: Mono would otherwise save a key of its own making.
                rsa.ImportParameters(certificate.GetRSAPrivateKey().ExportParameters(true));
                // Persisting keeps the imported key in the container after the provider is
                // disposed.
                rsa.PersistKeyInCsp = true;
            }
            return key;
        }

        /// <summary>
        /// Reads a DER length and moves i past it. Below 0x80 the byte is the length itself;
        /// otherwise its low seven bits count the big-endian bytes that follow, so 82 01 2C gives
        /// 300.
        /// </summary>
        private static int Length(byte[] der, ref int i)
        {
            int length = der[i++];
            if (length < 0x80) return length;
            int count = length & 0x7f;
            for (length = 0; count > 0; count--) length = (length << 8) | der[i++];
            return length;
        }

        // Mono's CookieTransform declares Encode only, so Decode is called on the transform's own type.
        private static byte[] Decode(CookieTransform transform, byte[] encoded)
        {
            try
            {
                return (byte[])transform.GetType().GetMethod("Decode", new[] { typeof(byte[]) }).Invoke(transform, new object[] { encoded });
            }
            catch (TargetInvocationException e)
            {
                // Rethrowing the inner exception lets callers and Assert.Throws see the
                // CryptographicException rather than the reflection wrapper.
                throw e.InnerException;
            }
        }

        [Fact]
        public void TheHandlerCompressesEncryptsAndSignsCookiesWithTheConfiguredCertificate()
        {
            // The key must be exportable because KeyPair copies its private parameters into the
            // container.
            InStore(StoreLocation.LocalMachine, new[] { Pfx("sso.pfx", X509KeyStorageFlags.Exportable) }, () =>
            {
                var handler = new RSASessionSecurityTokenHandler();
                var transforms = handler.Transforms;
                // The transforms come in encoding order: compress, then encrypt, then sign.
                Assert.Equal(new[] { "DeflateCookieTransform", "RsaEncryptionCookieTransform", "RsaSignatureCookieTransform" }, transforms.Select(t => t.GetType().Name));

                // Twenty copies of the same element give the deflate step something to compress.
                byte[] cookie = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("<SecurityContextToken>ann@corp.test</SecurityContextToken>", 20)));
                // Each transform encodes the previous one's output, following the list's order.
                byte[] encoded = transforms.Aggregate(cookie, (value, transform) => transform.Encode(value));
                Assert.False(Encoding.UTF8.GetString(encoded).Contains("ann@corp.test"));

                // Decoding runs the list backwards, checking the signature, then decrypting, then
                // inflating.
                Func<byte[], byte[]> decode = e => transforms.Reverse().Aggregate(e, (value, transform) => Decode(transform, value));
                Assert.Equal(cookie, decode(encoded));

                // A changed byte anywhere fails the signature.
                encoded[encoded.Length - 1] ^= 1;
                Assert.Throws<CryptographicException>(() => decode(encoded));
            });
        }

        [Fact]
        public void TheCertificateMustBeFoundOnceBySubjectName()
        {
            // A subject with no match fails with an ApplicationException whose message includes
            // the subject.
            var ex = Assert.Throws<ApplicationException>(() => SSOUtility.GetCertificate(StoreName.My, StoreLocation.CurrentUser, "CN=Nobody"));
            Assert.Equal("No certificate was found for subject Name CN=Nobody", ex.Message);

            // Two certificates with the same subject and no private keys are added, so no key
            // containers are made.
            InStore(StoreLocation.CurrentUser, new[] { Cer("sso.pfx"), Cer("sso-twin.pfx") }, () =>
            {
                // A lowercase subject still finds both certificates, so matching ignores case, and
                // more than one match is refused.
                ex = Assert.Throws<ApplicationException>(() => SSOUtility.GetCertificate(StoreName.My, StoreLocation.CurrentUser, Subject.ToLowerInvariant()));
                Assert.StartsWith("There are multiple certificates", ex.Message);
            });

            InStore(StoreLocation.CurrentUser, new[] { Cer("sso.pfx") }, () =>
                Assert.Equal(Subject, SSOUtility.GetCertificate(StoreName.My, StoreLocation.CurrentUser, Subject).Subject));
        }
    }
}
