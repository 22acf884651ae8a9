/*
 * Attaches an in-process listener to LogEventSource.Log and checks the event ids and payload
 * positions of failure and performance events. The listener types come from the logging assembly
 * through the extern alias, while EventLevel and EventKeywords come from
 * System.Diagnostics.Tracing. The request Uri is split into path, query, host and port payload
 * items. Extra data arrives as JSON text.
 */
extern alias logging;
using System;
using System.Collections.Generic;
using System.Diagnostics.Tracing;
using logging::Albezo.CommonServices.Logging;
using EventListener = logging::System.Diagnostics.Tracing.EventListener;
using EventWrittenEventArgs = logging::System.Diagnostics.Tracing.EventWrittenEventArgs;
using Xunit;

namespace Albezo.CommonServices.Logging.Tests
{
    public class LogEventSourceTests
    {
        sealed class Listener : EventListener
        {
            public readonly List<EventWrittenEventArgs> Events = new List<EventWrittenEventArgs>();
            /// <summary>
            /// Events are added under a lock in case they are written from other threads.
            /// </summary>
            protected override void OnEventWritten(EventWrittenEventArgs e) { lock (Events) Events.Add(e); }
        }

        static Listener Listen(EventLevel level, EventKeywords keywords)
        {
            var listener = new Listener();
            // Events are enabled before the listener is returned, and disposing it through using
            // stops collection at the end of each block.
            listener.EnableEvents(LogEventSource.Log, level, keywords);
            return listener;
        }

        static readonly Uri Request = new Uri("http://host.example:8080/api/items?id=7");

        [Fact]
        public void FailuresReachTheListenerWithTheirPayload()
        {
            var user = Guid.NewGuid();
            using (var l = Listen(EventLevel.Verbose, EventKeywords.All))
            {
                LogEventSource.Log.CriticalFailure(user, Guid.Empty, Request, "GET", new InvalidOperationException("boom"), new[] { 1, 2 });
                LogEventSource.Log.Failure(user, Guid.Empty, Request, "POST", "bad", null);

                // Critical failures have id 101. Payload 0 is the user, 2 the path, 3 the query
                // with its "?", 5 the host, 6 the port, 7 text containing the exception message,
                // and 8 the data array as JSON.
                var critical = l.Events.Find(e => e.EventId == 101);
                Assert.Equal(user, critical.Payload[0]);
                Assert.Equal("/api/items", critical.Payload[2]);
                Assert.Equal("?id=7", critical.Payload[3]);
                Assert.Equal("host.example", critical.Payload[5]);
                Assert.Equal(8080, critical.Payload[6]);
                Assert.Contains("boom", (string)critical.Payload[7]);
                Assert.Equal("[1,2]", critical.Payload[8]);

                var failure = l.Events.Find(e => e.EventId == 102);
                // A string message is JSON-encoded with its quotes, and null data becomes an empty
                // string rather than "null".
                Assert.Equal("\"bad\"", failure.Payload[7]);
                Assert.Equal(string.Empty, failure.Payload[8]);
            }
        }

        [Fact]
        public void RumRecordCarriesThePayloadOnlyAtVerbose()
        {
            // At Verbose the performance keyword gives event 103, with the duration as a long and
            // the data as JSON.
            using (var l = Listen(EventLevel.Verbose, LogEventSource.Keywords.Performance))
            {
                LogEventSource.Log.RUMRecord(Guid.Empty, Guid.Empty, Request, "GET", 42, "x");
                var e = Assert.Single(l.Events);
                Assert.Equal(103, e.EventId);
                Assert.Equal(42L, e.Payload[7]);
                Assert.Equal("\"x\"", e.Payload[8]);
            }
            using (var l = Listen(EventLevel.Informational, LogEventSource.Keywords.Performance))
            {
                // At Informational the record comes out as event 104, and a null Uri yields an
                // empty path and port 0.
                LogEventSource.Log.RUMRecord(Guid.Empty, Guid.Empty, null, null, 5, "x");
                var e = Assert.Single(l.Events);
                Assert.Equal(104, e.EventId);
                Assert.Equal(string.Empty, e.Payload[2]);
                Assert.Equal(0, e.Payload[6]);
            }
        }
    }
}
