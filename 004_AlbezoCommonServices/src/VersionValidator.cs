/*
 * Checks that the running assembly's version equals the version stored for the given service in
 * the database Version table, and writes an event log error when they differ. A stored value of
 * "debug" accepts any version. Any exception while reading versions or querying is caught, logged
 * as a database connection error and reported as false, so callers only ever see a boolean.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Reflection;

namespace Albezo.CommonServices
{
    public static class VersionValidator
    {
        public static bool ValidateServiceVersion(AlbezoServices service, string serviceName, Assembly assembly)
        {
            var valid = false;

            try
            {
                var dllVersion = assembly.GetName().Version.ToString();
                var numeralSet = dllVersion.Split(DELIMITER);

                // Only four-part versions are compared. Any other shape, on either side, leaves
                // the result false without logging.
                if (numeralSet.Length == VERSION_PART_COUNT)
                {
                    var dbVersion = string.Empty;
                    using (Albezo.CommonServices.DataAccess.DBAccess connection = new Albezo.CommonServices.DataAccess.DBAccess())
                    {
                        // The column name comes from the service enum's name. A null or non-string
                        // result makes a later step throw, and the catch below reports that as a
                        // connection error.
                        dbVersion = (string)connection.ExecuteScalar(string.Format(QUERY, service.ToString()), null, CommandType.Text, WAIT_TIMEOUT);
                    }

                    if (dbVersion.Equals(BYPASS, StringComparison.OrdinalIgnoreCase))
                    {
                        valid = true;
                    }
                    else
                    {
                        var compareNumerals = dbVersion.Split(DELIMITER);
                        if (compareNumerals.Length == VERSION_PART_COUNT)
                        {
                            if (int.Parse(numeralSet[0]) == int.Parse(compareNumerals[0]) &&
                                int.Parse(numeralSet[1]) == int.Parse(compareNumerals[1]) &&
                                int.Parse(numeralSet[2]) == int.Parse(compareNumerals[2]) &&
                                int.Parse(numeralSet[3]) == int.Parse(compareNumerals[3]))
                                valid = true;
                            else
                                Utility.RaiseMessageToEventLog(Utility.CPEventSource.SYSTEM, EventLogEntryType.Error, string.Format(ERRORMESSAGE, serviceName));
                        }
                    }
                }
            }
            catch (Exception)
            {
                Utility.RaiseMessageToEventLog(Utility.CPEventSource.SYSTEM, EventLogEntryType.Error, string.Format(ERRORDBCONNECT, serviceName, assembly.GetName().Name));
            }

            return valid;
        }

        private const char DELIMITER = '.';
        private const string BYPASS = "debug";
        private const int VERSION_PART_COUNT = 4;
        private const int WAIT_TIMEOUT = 0;

        private const string ERRORMESSAGE = "Unable to start {0} Service due to version incompatibility.";
        private const string ERRORDBCONNECT = "Unable to start {0} Service due to an error connecting to the database.\n\rEnsure the SQLSettings parameter in the {1}.exe.config is correctly set and encrypted.";

        /// <summary>
        /// {0} = Windows Service, Web Service or API Service
        /// </summary>
        private const string QUERY = "SELECT {0} FROM Version WITH (NOLOCK)";
    }
}
