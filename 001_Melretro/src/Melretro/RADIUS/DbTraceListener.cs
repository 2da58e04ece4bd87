using System;
using System.Diagnostics;
using BusLayer;
using Melretro.RADIUS.Common;

namespace Melretro.RADIUS
{
    /// <summary>
    /// Writes the trace into the ErrorLog table through the business layer.
    /// </summary>
    public class DbTraceListener : TraceListener
    {
        private readonly Business business = new Business();

        // A failed write logs an error, which is traced again: the flag stops that loop.
        [ThreadStatic]
        private static bool writing;

        public DbTraceListener(string name) : base(name)
        {
        }

        public override void Write(string message)
        {
            WriteLine(message);
        }

        public override void WriteLine(string message)
        {
            if (writing || string.IsNullOrEmpty(message.Trim()))
                return;
            writing = true;
            try
            {
                business.WriteError(message, 0);
            }
            finally
            {
                writing = false;
            }
        }

        public override void WriteLine(object o)
        {
            LogEvent logEvent = o as LogEvent;
            if (logEvent == null || writing)
            {
                base.WriteLine(o);
                return;
            }
            writing = true;
            try
            {
                business.WriteError(logEvent, 0);
            }
            finally
            {
                writing = false;
            }
        }

        /// <summary>
        /// Empties the ErrorLog table.
        /// </summary>
        public void Truncate()
        {
            business.TruncateErrorLog();
        }
    }
}
