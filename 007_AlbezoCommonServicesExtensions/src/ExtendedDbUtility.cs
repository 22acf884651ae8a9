/*
 * Builds, once in the static constructor, a connection string for a companion database: the
 * SQLSettings app setting is decrypted with a Crypto key generated from CPSeed, and _CPExtended is
 * appended to its database name.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;
    using System.Configuration;
    using System.Text.RegularExpressions;

    public static class ExtendedDbUtility
    {
        private const string CPSeed = "{CRYPTO-KEY-SEED-PLACEHOLDER}";
        private const string ExtendedDbname = "_CPExtended";

        private static readonly Regex rxDatabaseName =
            new Regex(
                "(?<=database=)([^;]+)",
                RegexOptions.IgnoreCase | RegexOptions.Multiline | RegexOptions.Compiled | RegexOptions.CultureInvariant);

        private static string _extendedDbConnection = String.Empty;

        static ExtendedDbUtility()
        {
            // An exception anywhere in this block makes every later access to the class throw
            // TypeInitializationException.
            using (var cypher = new Crypto())
            {
                cypher.GenerateKey(CPSeed);
                var encryptedDbConnection = ConfigurationManager.AppSettings["SQLSettings"];
                var dbConnection = cypher.Decrypt(encryptedDbConnection);

                // Example: "Server=s;Database=Main;" becomes "Server=s;Database=Main_CPExtended;".
                // The match is case-insensitive, and each "database=" match gets the suffix.
                _extendedDbConnection = rxDatabaseName.Replace(dbConnection, m => m.Value + ExtendedDbname);
            }
        }

        public static string ExtendedDbConnection => _extendedDbConnection;
    }
}
