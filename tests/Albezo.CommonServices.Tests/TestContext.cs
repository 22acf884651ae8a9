using System;
using Csla;

namespace Albezo.CommonServices.Tests
{
    /// <summary>The per-request values the business objects read from CSLA's global context.</summary>
    internal static class TestContext
    {
        public static readonly Guid User = new Guid("6f1c2a4e-1b9d-4c51-9e0a-2d6b3f7c8a91");

        static TestContext()
        {
            // Once, as the hosts do at start: logging and exception policies from the configuration.
            EnterpriseLibrary.Initialize();
        }

        public static void Set()
        {
            ApplicationContext.GlobalContext["Language"] = "E";
            ApplicationContext.GlobalContext["CodeId"] = "USA";
            ApplicationContext.GlobalContext["LoggedInUser"] = User.ToString();
            ApplicationContext.GlobalContext["CompanyProfile"] = "PSO";
        }

        /// <summary>The SQL Server of the test settings does not answer: the call got as far as opening it.</summary>
        public static bool ReachedSqlServer(Exception ex)
        {
            for (var e = ex; e != null; e = e.InnerException)
            {
                if (e is System.Data.SqlClient.SqlException)
                {
                    return true;
                }
            }

            return false;
        }
    }
}
