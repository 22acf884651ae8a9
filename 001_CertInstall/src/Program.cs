/*
 * Imports a PFX certificate into a Windows certificate store named on the command line. Main
 * checks for four arguments and that the file exists, then parses the location and store name with
 * fallbacks. It picks key storage flags from the location, loads the certificate and adds it to
 * the opened store. Exit codes are 1 for too few arguments, -1 for a missing file or failed
 * import, and 0 for success.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.IO;

namespace CertInstall
{
    class Program
    {
        static int Main(string[] args)
        {
            Console.WriteLine("Install PFX certificate to specified certificate store.");

            // Check arguments
            if (args.Length < 4)
            {
                Console.WriteLine("  Usage: CertIntstall <PFX file path> <password> <store: My | Root | CertificateAuthority> <location: CurrentUser | LocalMachine>");
                Console.WriteLine("  Note: - Parmeters are case-sensitive.  ");
                Console.WriteLine("        - Refer to System.Security.Cryptography.X509Certificates StoreName and StoreLocation for the valid list.");
                Console.WriteLine("");

                return 1;
            }

            // Validate PFX file path
            string path = args[0];
            string password = args[1];
            string strStoreName = args[2];
            // Only the location is lowercased, and its parse ignores case anyway, while the store
            // name is parsed case-sensitively.
            string strStoreLocation = args[3].ToLower();

            if (!File.Exists(path))
            {
                Console.WriteLine("PFX file could not be found. Path supplied (" + path + ")");

                return -1;
            }

            // Validate store location name
            StoreLocation storeLocation;
            // An unrecognised location, for example "machine", silently becomes LocalMachine
            // rather than failing.
            if (!Enum.TryParse<StoreLocation>(strStoreLocation, true, out storeLocation))
            {
                // Default to LocalMachine since StoreLocation CurrentUser
                // does not always work when running in IIS
                storeLocation = StoreLocation.LocalMachine;
            }

            X509KeyStorageFlags flags;

            // MachineKeySet puts the private key in the machine key store so it can be used beyond
            // the importing user, and PersistKeySet keeps the key after the certificate object is
            // gone so the stored certificate still has it.
            if (storeLocation == StoreLocation.LocalMachine)
            {
                flags = X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet;
            }
            else
            {
                flags = X509KeyStorageFlags.PersistKeySet;
            }

            // Validate store name
            StoreName storeName;
            // Without ignoreCase, "my" fails to parse and falls back to My, while "root" also
            // falls back to My instead of Root.
            if (!Enum.TryParse<StoreName>(strStoreName, out storeName))
            {
                // Default to new "My" since "Personal" is obsolete
                storeName = StoreName.My;
            }

            // A wrong password, an unreadable file or lacking write access to the store all end in
            // the catch below.
            try
            {
                // Load PFX as X509Certificate object
                X509Certificate2 cert = new X509Certificate2(path, password, flags);

                // Get certificate store
                X509Store store = new X509Store(storeName, storeLocation);

                // Open store
                store.Open(OpenFlags.ReadWrite);

                // Write certificate object to store
                store.Add(cert);

                // Close store
                store.Close();
            }
            catch(System.Exception ex)
            {
                Console.WriteLine("* ERROR: PFX file could not be imported. Error: " + ex.Message);

                return -1;
            }

            // Return success
            return 0;
        }
    }
}
