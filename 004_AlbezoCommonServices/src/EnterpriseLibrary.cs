/*
 * Wires Enterprise Library logging and exception handling to one shared configuration source,
 * installing the process-wide log writer and exception manager that the static Logger and
 * ExceptionPolicy use.
 */
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Microsoft.Practices.EnterpriseLibrary.Logging.Configuration;

namespace Albezo.CommonServices
{
    /// <summary>
    /// Factory methods for all Enterprise Library tasks.
    /// </summary>
    public static class EnterpriseLibrary
    {
        /// <summary>
        /// Intializes each of the Enterprise Library tasks.
        /// </summary>
        public static void Initialize()
        {
            var configurationSource = ConfigurationSourceFactory.Create();

            var logWriterFactory = new LogWriterFactory(configurationSource);
            Logger.SetLogWriter(logWriterFactory.Create(), true);

            var policyFactory = new ExceptionPolicyFactory(configurationSource);
            var manager = policyFactory.CreateManager();
#pragma warning disable 612,618
            ExceptionPolicy.SetExceptionManager(manager, true);
#pragma warning restore 612,618
        }
    }
}
