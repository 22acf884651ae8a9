/*
 * Logs an exception to the event log through Utility, as an Error under AllComponents by default,
 * and returns the same exception so the call can sit inside a throw statement.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;
    using System.Diagnostics;

    public static class ExceptionExtensions
    {
        public static Exception RaiseErrorToEventLog(
            this Exception value,
            Utility.CPEventSource source = Utility.CPEventSource.AllComponents,
            EventLogEntryType eventLogEntryType = EventLogEntryType.Error)
        {
            Utility.RaiseErrorToEventLog(source, eventLogEntryType, value);
            return value;
        }
    }
}
