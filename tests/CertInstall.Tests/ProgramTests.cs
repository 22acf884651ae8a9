/*
 * Runs CertInstall's private Main through reflection and checks its exit codes: 0 after importing
 * a PFX, 1 with usage text for too few arguments, and -1 for a missing file or wrong password.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using Xunit;

namespace CertInstall.Tests
{
    public class ProgramTests
    {
        static readonly string Pfx = Path.Combine(Path.GetDirectoryName(typeof(ProgramTests).Assembly.Location), "test.pfx");

        static int Run(params string[] args)
        {
            // Main is static and non-public, so it is looked up by name in the CertInstall
            // assembly.
            var main = Type.GetType("CertInstall.Program, CertInstall").GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic);
            // The argument array is wrapped in an object[] so Main receives it as its single
            // parameter.
            return (int)main.Invoke(null, new object[] { args });
        }

        [Fact]
        public void ImportsThePfxIntoTheChosenStore()
        {
            // The PFX is loaded here only to learn its thumbprint for the lookup below.
            var cert = new X509Certificate2(Pfx, "secret");
            Assert.Equal(0, Run(Pfx, "secret", "My", "CurrentUser"));

            var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            try
            {
                var found = store.Certificates.Find(X509FindType.FindByThumbprint, cert.Thumbprint, false);
                Assert.Single(found);
                // The imported certificate is removed so the user's store is left as it was.
                store.Remove(found[0]);
            }
            finally { store.Close(); }
        }

        [Fact]
        public void FewerThanFourArgumentsPrintTheUsage()
        {
            var output = new StringWriter();
            var old = Console.Out;
            // Console output is captured to read the usage text, and restored even if the
            // assertion fails.
            Console.SetOut(output);
            try { Assert.Equal(1, Run(Pfx, "secret", "My")); }
            finally { Console.SetOut(old); }
            Assert.Contains("Usage:", output.ToString());
        }

        [Fact]
        public void MissingFileOrWrongPasswordFails()
        {
            Assert.Equal(-1, Run(Pfx + ".missing", "secret", "My", "CurrentUser"));
            Assert.Equal(-1, Run(Pfx, "wrong", "My", "CurrentUser"));
        }
    }
}
