// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: ApplicationContext.GlobalContext.
// The suite keeps per-request values in GlobalContext ("Language", "CodeId", "CompanyProfile", ...),
// reads them with the indexer, Add, Remove and Contains, and casts it to HybridDictionary.
// The context lives in HttpContext.Items during an ASP.NET request and per thread elsewhere.
using System;
using System.Collections.Specialized;
using System.Web;

namespace Csla
{
    /// <summary>
    /// Values shared by the business objects of one request (or one thread outside ASP.NET).
    /// </summary>
    public static class ApplicationContext
    {
        private const string GlobalContextKey = "Csla.GlobalContext";

        [ThreadStatic]
        private static ContextDictionary _threadGlobalContext;

        /// <summary>
        /// The global context of the current request, or of the current thread outside ASP.NET.
        /// </summary>
        public static ContextDictionary GlobalContext
        {
            get
            {
                var http = HttpContext.Current;
                if (http != null)
                {
                    var context = http.Items[GlobalContextKey] as ContextDictionary;
                    if (context == null)
                    {
                        context = new ContextDictionary();
                        http.Items[GlobalContextKey] = context;
                    }
                    return context;
                }
                return _threadGlobalContext ?? (_threadGlobalContext = new ContextDictionary());
            }
        }

        /// <summary>
        /// Replaces the context of the current thread (used to carry the caller's values to a
        /// background fetch).
        /// </summary>
        internal static void SetGlobalContext(ContextDictionary context)
        {
            var http = HttpContext.Current;
            if (http != null)
                http.Items[GlobalContextKey] = context;
            else
                _threadGlobalContext = context;
        }
    }

    /// <summary>
    /// Dictionary of context values; a missing key reads as null.
    /// </summary>
    [Serializable]
    public class ContextDictionary : HybridDictionary
    {
        internal ContextDictionary Copy()
        {
            var copy = new ContextDictionary();
            foreach (System.Collections.DictionaryEntry entry in this)
                copy.Add(entry.Key, entry.Value);
            return copy;
        }
    }
}
