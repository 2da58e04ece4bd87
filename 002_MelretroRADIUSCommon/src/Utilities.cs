using System;
using System.Diagnostics;

namespace Melretro.RADIUS.Common
{
    public static class Utilities
    {
        /// <summary>
        /// The messages of the exception and all its inner exceptions, one per line.
        /// </summary>
        public static string GetAllErrorMessages(Exception ex)
        {
            string messages = string.Empty;
            for (Exception e = ex; e != null; e = e.InnerException)
                messages += e.Message + Environment.NewLine;
            return messages;
        }

        public static void WriteTraceLogError(string Message)
        {
            Trace.WriteLine(DateTime.Now + " " + Message);
            Trace.Flush();
        }

        public static void WriteTraceLogError(LogEvent Event)
        {
            Trace.WriteLine(Event);
            Trace.Flush();
        }

        /// <summary>
        /// Dictionary usage flags: "1", "yes" or "true" is set; anything else, or a missing field,
        /// is not.
        /// </summary>
        public static bool ConvBool(string Value)
        {
            Value = Value.Trim().ToLower();
            return Value == "1" || Value == "yes" || Value == "true";
        }

        // Database columns: DBNull becomes the type's empty value.
        public static string ConvStr(object Value)
        {
            return Value == null || Value == DBNull.Value ? string.Empty : Convert.ToString(Value);
        }

        public static int ConvInt(object Value)
        {
            return Value == null || Value == DBNull.Value ? 0 : Convert.ToInt32(Value);
        }

        public static DateTime ConvDate(object Value)
        {
            return Value == null || Value == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(Value);
        }

        public static decimal ConvDec(object Value)
        {
            return Value == null || Value == DBNull.Value ? 0 : Convert.ToDecimal(Value);
        }
    }
}
