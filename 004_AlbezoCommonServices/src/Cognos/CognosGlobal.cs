using System;
using System.Diagnostics;
using cognosdotnet_10_2;

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// State shared by the report-model tools in one process: the signed-in resource and its
    /// session, the report server's service proxies (created on first use for the configured
    /// dispatcher) and the constants the model synchronisation uses.
    /// </summary>
    public static class CognosGlobal
    {
        private static contentManagerService1 _contentManagerService;
        private static reportService1 _reportService;

        /// <summary>Sessions of the model tools are program sessions, as the API services open them.</summary>
        public const string ApplicationType = "P";

        /// <summary>The record lock type the model synchronisation holds while a user works on the model.</summary>
        public const string LockType = "Cognos";

        /// <summary>The earliest date SQL Server's datetime holds; stored where a date was never set.</summary>
        public static readonly DateTime MinDateTime = new DateTime(1753, 1, 1);

        /// <summary>The resource the model tools run as.</summary>
        public static string ResourceId { get; set; }

        /// <summary>The session of that resource.</summary>
        public static string SessionId { get; set; }

        public static contentManagerService1 ContentManagerService
        {
            get { return _contentManagerService ?? (_contentManagerService = new contentManagerService1 { Url = CognosSettings.ContentManagerUrl }); }
            set { _contentManagerService = value; }
        }

        public static reportService1 ReportService
        {
            get { return _reportService ?? (_reportService = new reportService1 { Url = CognosSettings.ContentManagerUrl, biBusHeaderValue = ContentManagerService.biBusHeaderValue }); }
            set { _reportService = value; }
        }

        /// <summary>Writes the exception to the event log under the Report Designer source.</summary>
        public static void RaiseErrorToEventLog(Exception exp)
        {
            Utility.RaiseMessageToEventLog(Utility.CPEventSource.ReportDesigner, EventLogEntryType.Error, exp.ToString());
        }
    }
}
