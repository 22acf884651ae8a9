using System;
using Csla;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>The per-request values the business objects read from CSLA's global context.</summary>
    internal static class TestContext
    {
        public static readonly Guid User = new Guid("1b6f0c2e-5a7d-4e80-9c31-0d2a4b6e8f10");

        static TestContext()
        {
            // Once, as the hosts do at start: logging and exception policies from the configuration.
            Albezo.CommonServices.EnterpriseLibrary.Initialize();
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
