using System;
using System.Diagnostics;

namespace SysaVo.WinForms.Internal
{
    public static class TraceManager
    {
        /// <summary>
        /// Volatile so that a source replaced by Initialize becomes visible to other threads.
        /// </summary>
        private volatile static TraceSource source;

        internal static TraceSource Source
        {
            get
            {
                // Created lazily with Warning level under the name "SysaVo"; two threads may race
                // here and each create a source, and either one may end up stored.
                if (source == null)
                {
                    source = new TraceSource("SysaVo", SourceLevels.Warning);
                }
                return source;
            }
        }

        /// <summary>
        /// With Conditional("TRACE"), calls to these methods are removed from callers compiled
        /// without the TRACE symbol, arguments included.
        /// </summary>
        [Conditional("TRACE")]
        public static void Initialize(string name)
        {
            source = new TraceSource(name);
        }

        [Conditional("TRACE")]
        public static void TraceEvent(TraceEventType eventType, int id, string format, params object[] args)
        {
            Source.TraceEvent(eventType, id, format, args);
        }

        [Conditional("TRACE")]
        public static void TraceEvent(TraceEventType eventType, string format, params object[] args)
        {
            TraceEvent(eventType, 0, format, args);
        }

        [Conditional("TRACE")]
        public static void TraceEvent(TraceEventType eventType, int id, Exception e, string titleFormat, params object[] args) 
        {
            // The title is formatted with its arguments first, and the exception text is passed as an
            // argument, so any braces in it are kept as written.
            string title = args == null ? titleFormat : string.Format(titleFormat, args);
            TraceEvent(eventType, id, "{0}", title + "\n" + e.ToString());
        }

        [Conditional("TRACE")]
        public static void TraceEvent(TraceEventType eventType, Exception e, string titleFormat, params object[] args)
        {
            TraceEvent(eventType, 0, e, titleFormat, args);
        }
    }
}
