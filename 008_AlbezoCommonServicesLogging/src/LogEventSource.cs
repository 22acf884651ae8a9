/*
 * An event source named "Albezo" that emits failure and performance records for web API and
 * WebSocket requests. Each [Event] method checks whether a listener wants its level and keywords,
 * replaces null strings with empty ones, and writes with the same id as its attribute. The
 * [NonEvent] overloads take a Uri, an exception or arbitrary objects, split the Uri into path,
 * query, host and port, and turn objects into strings (JSON when the runtime type is serializable,
 * otherwise ToString) before handing off to an [Event] method. Callers reach the single instance
 * through Log.
 */
using Newtonsoft.Json;
using System;
using System.Diagnostics.Tracing;

namespace Albezo.CommonServices.Logging
{
    [EventSource(Name = "Albezo")]
    public class LogEventSource : EventSource
    {
        /// <summary>
        /// Private so Log is the only way to get an instance; passing true makes event write errors
        /// throw instead of being dropped.
        /// </summary>
        LogEventSource() : base(true) { }

        /// <summary>
        /// Lazy defaults to thread-safe creation, so concurrent first calls to Log still build only
        /// one source.
        /// </summary>
        private static readonly Lazy<LogEventSource> _log = new Lazy<LogEventSource>(() => new LogEventSource());
        public static LogEventSource Log
        {
            get { return _log.Value; }
        }

        public class Keywords
        {
            /// <summary>
            /// Keywords are bit flags combined with |, so each one needs its own bit.
            /// </summary>
            public const EventKeywords WebApi = (EventKeywords)0x0001;
            public const EventKeywords Performance = (EventKeywords)0x0002;
            public const EventKeywords WebSockets = (EventKeywords)0x0004;
        }

        public class Tasks
        {
            public const EventTask Page = (EventTask)1;
            public const EventTask DBQuery = (EventTask)2;
        }

        /// <summary>
        /// {7} in Message is the eighth parameter, message, counting from zero at userId.
        /// </summary>
        [Event(101, Keywords = Keywords.WebApi | Keywords.WebSockets, Message = "Critical Failure: {7}", Level = EventLevel.Critical)]
        public void CriticalFailure(Guid userId, Guid sessionId, string uri, string query, string action, string hostname, int port, string message, string payLoad = "")
        {
            // Skips the write when no listener has this level and keyword set enabled.
            if (IsEnabled(EventLevel.Critical, Keywords.WebApi | Keywords.WebSockets))
            {
                // The id and argument order must match the attribute and parameter list, since the
                // event schema is built from the method signature.
                WriteEvent(101, userId, sessionId, uri ?? string.Empty, query ?? string.Empty, action ?? string.Empty, hostname ?? string.Empty, port, message ?? string.Empty, payLoad ?? string.Empty);
            }
        }

        [NonEvent]
        public void CriticalFailure(Guid userId, Guid sessionId, Uri requestUri, string action, Exception ex, object payLoad = null)
        {
            CriticalFailure(
                userId,
                sessionId,
                requestUri == null ? string.Empty : requestUri.AbsolutePath,
                requestUri == null ? string.Empty : requestUri.Query,
                action == null ? string.Empty : action,
                requestUri == null ? string.Empty : requestUri.Host,
                requestUri == null ? 0 : requestUri.Port,
                ex == null ? string.Empty : ex.ToString(),
                payLoad == null ? string.Empty : payLoad.GetType().IsSerializable ? JsonConvert.SerializeObject(payLoad) : payLoad.ToString());
        }

        [Event(102, Keywords = Keywords.WebApi | Keywords.WebSockets, Message = "Failure: {7}", Level = EventLevel.Error)]
        public void Failure(Guid userId, Guid sessionId, string uri, string query, string action, string hostName, int port, string message, string payLoad = "")
        {
            if (IsEnabled(EventLevel.Error, Keywords.WebApi | Keywords.WebSockets))
            {
                WriteEvent(102, userId, sessionId, uri ?? string.Empty, query ?? string.Empty, action ?? string.Empty, hostName ?? string.Empty, port, message ?? string.Empty, payLoad ?? string.Empty);
            }
        }

        [NonEvent]
        public void Failure(Guid userId, Guid sessionId, Uri requestUri, string action, object message, object payLoad = null)
        {
            // action goes through unchanged because the typed Failure replaces null with empty;
            // message is converted the same way as payLoad.
            Failure(
                userId,
                sessionId,
                requestUri == null ? string.Empty : requestUri.AbsolutePath,
                requestUri == null ? string.Empty : requestUri.Query,
                action,
                requestUri == null ? string.Empty : requestUri.Host,
                requestUri == null ? 0 : requestUri.Port,
                message == null ? string.Empty : message.GetType().IsSerializable ? JsonConvert.SerializeObject(message) : message.ToString(),
                payLoad == null ? string.Empty : payLoad.GetType().IsSerializable ? JsonConvert.SerializeObject(payLoad) : payLoad.ToString());
        }

        /// <summary>
        /// Verbose level, so this variant with the payload only fires when a listener asks for the
        /// most detail.
        /// </summary>
        [Event(103, Keywords = Keywords.Performance, Message = "Performance: {7}", Level = EventLevel.Verbose)]
        public void RUMRecordWithPayload(Guid userId, Guid sessionId, string uri, string query, string action, string hostName, int port, long responseTime, string payLoad)
        {
            if (IsEnabled(EventLevel.Verbose, Keywords.Performance))
            {
                // payLoad is not null-checked here; the RUMRecord overload below always passes a
                // string.
                WriteEvent(103, userId, sessionId, uri ?? string.Empty, query ?? string.Empty, action ?? string.Empty, hostName ?? string.Empty, port, responseTime, payLoad);
            }
        }

        /// <summary>
        /// {7} is responseTime here, the eighth parameter.
        /// </summary>
        [Event(104, Keywords = Keywords.Performance, Message = "Performance: {7}", Level = EventLevel.Informational)]
        public void RUMRecord(Guid userId, Guid sessionId, string uri, string query, string action, string hostName, int port, long responseTime)
        {
            if (IsEnabled(EventLevel.Informational, Keywords.Performance))
            {
                WriteEvent(104, userId, sessionId, uri ?? string.Empty, query ?? string.Empty, action ?? string.Empty, hostName ?? string.Empty, port, responseTime);
            }
        }

        [NonEvent]
        public void RUMRecord(Guid userId, Guid sessionId, Uri requestUri, string action, long responseTime, object payLoad = null)
        {
            // Verbose is checked first because a listener enabled at Verbose also gets
            // Informational; checking in the other order would never reach the payload variant.
            if (IsEnabled(EventLevel.Verbose, Keywords.Performance))
            {
                RUMRecordWithPayload(
                    userId,
                    sessionId,
                    requestUri == null ? string.Empty : requestUri.AbsolutePath,
                    requestUri == null ? string.Empty : requestUri.Query,
                    action ?? string.Empty,
                    requestUri == null ? string.Empty : requestUri.Host,
                    requestUri == null ? 0 : requestUri.Port,
                    responseTime,
                    payLoad == null ? string.Empty : payLoad.GetType().IsSerializable ? JsonConvert.SerializeObject(payLoad) : payLoad.ToString());
                // Returning stops the same request from also being written as event 104.
                return;
            }

            // At Informational only, the payload is dropped and never serialized, which avoids the
            // JSON cost.
            if (IsEnabled(EventLevel.Informational, Keywords.Performance))
            {
                RUMRecord(
                    userId,
                    sessionId,
                    requestUri == null ? string.Empty : requestUri.AbsolutePath,
                    requestUri == null ? string.Empty : requestUri.Query,
                    action ?? string.Empty,
                    requestUri == null ? string.Empty : requestUri.Host,
                    requestUri == null ? 0 : requestUri.Port,
                    responseTime);
            }
        }
    }
}
