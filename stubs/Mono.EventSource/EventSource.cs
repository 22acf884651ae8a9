// Stand-in for System.Diagnostics.Tracing.EventSource and EventListener on Mono.
// Mono's mscorlib holds only empty shells of these two classes (IsEnabled is always false and
// WriteEvent does nothing), so LogEventSource's events never reach a listener there. This file is
// compiled into 008 (Albezo.CommonServices.Logging) as source, where it takes the place of
// mscorlib's two classes (warning CS0436); the attributes and enums still come from mscorlib.
// It dispatches events in process to EventListeners, as the real classes do; there is no ETW.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Reflection;

namespace System.Diagnostics.Tracing
{
    public class EventSource : IDisposable
    {
        readonly Dictionary<EventListener, (EventLevel Level, EventKeywords Keywords)> listeners = new Dictionary<EventListener, (EventLevel, EventKeywords)>();
        readonly Dictionary<int, (EventAttribute Event, string Name, string[] PayloadNames)> events;

        /// <summary>
        /// This stub ignores throwOnEventWriteErrors. In the framework's EventSource, true makes a
        /// failure to write an event throw.
        /// </summary>
        protected EventSource(bool throwOnEventWriteErrors)
        {
            Name = GetType().GetCustomAttribute<EventSourceAttribute>()?.Name ?? GetType().Name;
            events = GetType().GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
                .Select(m => (Method: m, Event: m.GetCustomAttribute<EventAttribute>()))
                .Where(e => e.Event != null)
                .ToDictionary(e => e.Event.EventId, e => (e.Event, e.Method.Name, e.Method.GetParameters().Select(p => p.Name).ToArray()));
        }

        public string Name { get; }

        public bool IsEnabled() { lock (listeners) return listeners.Count > 0; }

        public bool IsEnabled(EventLevel level, EventKeywords keywords)
        {
            lock (listeners) return listeners.Values.Any(l => Matches(l, level, keywords));
        }

        static bool Matches((EventLevel Level, EventKeywords Keywords) listener, EventLevel level, EventKeywords keywords)
        {
            bool levelOn = listener.Level == EventLevel.LogAlways || level <= listener.Level;
            bool keywordsOn = listener.Keywords == EventKeywords.None || keywords == EventKeywords.None || (listener.Keywords & keywords) != 0;
            return levelOn && keywordsOn;
        }

        internal void Enable(EventListener listener, EventLevel level, EventKeywords keywords) { lock (listeners) listeners[listener] = (level, keywords); }

        internal void Disable(EventListener listener) { lock (listeners) listeners.Remove(listener); }

        protected void WriteEvent(int eventId, params object[] args)
        {
            events.TryGetValue(eventId, out var e);
            EventLevel level = e.Event?.Level ?? EventLevel.LogAlways;
            EventKeywords keywords = e.Event?.Keywords ?? EventKeywords.None;
            List<EventListener> targets;
            lock (listeners) targets = listeners.Where(l => Matches(l.Value, level, keywords)).Select(l => l.Key).ToList();
            foreach (var listener in targets)
            {
                listener.Dispatch(new EventWrittenEventArgs(this, eventId, e.Name, level, keywords, e.Event?.Message, e.PayloadNames, args ?? new object[0]));
            }
        }

        public void Dispose() { lock (listeners) listeners.Clear(); }
    }

    /// <summary>
    /// This stub has no OnEventSourceCreated callback or EventSourceCreated event, which the
    /// framework's EventListener raises for every event source in the process. Here a listener only
    /// reaches a source that it passes to EnableEvents itself.
    /// </summary>
    public abstract class EventListener : IDisposable
    {
        readonly List<EventSource> sources = new List<EventSource>();

        public void EnableEvents(EventSource eventSource, EventLevel level, EventKeywords matchAnyKeyword = EventKeywords.None)
        {
            eventSource.Enable(this, level, matchAnyKeyword);
            lock (sources) if (!sources.Contains(eventSource)) sources.Add(eventSource);
        }

        public void DisableEvents(EventSource eventSource)
        {
            eventSource.Disable(this);
            lock (sources) sources.Remove(eventSource);
        }

        internal void Dispatch(EventWrittenEventArgs e) => OnEventWritten(e);

        protected internal abstract void OnEventWritten(EventWrittenEventArgs eventData);

        public virtual void Dispose()
        {
            lock (sources) { foreach (var s in sources) s.Disable(this); sources.Clear(); }
        }
    }

    public class EventWrittenEventArgs : EventArgs
    {
        internal EventWrittenEventArgs(EventSource source, int id, string name, EventLevel level, EventKeywords keywords, string message, string[] payloadNames, object[] payload)
        {
            EventSource = source; EventId = id; EventName = name; Level = level; Keywords = keywords; Message = message;
            PayloadNames = new ReadOnlyCollection<string>(payloadNames ?? new string[0]);
            Payload = new ReadOnlyCollection<object>(payload);
        }

        public EventSource EventSource { get; }
        public int EventId { get; }
        public string EventName { get; }
        public EventLevel Level { get; }
        public EventKeywords Keywords { get; }
        public string Message { get; }
        public ReadOnlyCollection<string> PayloadNames { get; }
        public ReadOnlyCollection<object> Payload { get; }
    }
}
