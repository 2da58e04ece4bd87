/*
 * Loads proxy rules from ProxyInfo.cfg in the application base directory into the shared static
 * Rules list, one rule per non-comment line. Each call to load() replaces the previous rules, and
 * any read or parse error is logged and ends loading, keeping only the rules parsed before it.
 */
using System;
using System.Collections;
using System.IO;

namespace Melretro.RADIUS.Common
{
    /// <summary>
    /// Класс загрузки ProxyInfo
    /// </summary>
    public class ProxyInfo
    {

        /// <summary>
        /// Правила ProxyInfo
        /// </summary>
        public static ArrayList Rules = new ArrayList();

        /// <summary>
        /// Структура, для хранения правила прокси
        /// </summary>
        public class ProxyRule
        {
            /// <summary>
            /// Имя атрибута
            /// </summary>
            public string AttribName;

            /// <summary>
            /// Искомое значение
            /// </summary>
            public string AttribValue;

            /// <summary>
            /// IP адрес прокси авторизации
            /// </summary>
            public string AuthServer;

            /// <summary>
            /// Порт прокси авторизации
            /// </summary>
            public int AuthPort;

            /// <summary>
            /// IP-адрес прокси аккаунтинга
            /// </summary>
            public string AccServer;

            /// <summary>
            /// Порт прокси аккаунтинга
            /// </summary>
            public int AccPort;

            /// <summary>
            /// Положение атрибута AttribName в списке атрибутов
            /// </summary>
            public byte ValuePos;
        }

        /// <summary>
        /// Загружает правила ProxyInfo.
        /// </summary>
        public static void load()
        {
            // Clearing first means a reload never keeps stale rules, even when the file is now
            // missing.
            Rules.Clear();
            StreamReader s = null;
            try
            {
                s = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "\\ProxyInfo.cfg");
                string line;
                while ((line = s.ReadLine()) != null)
                {
                    // Tabs become spaces so fields may be split by either; the outer test passes
                    // empty lines and lines not starting with '#', and the inner test then drops
                    // the empty ones.
                    line = line.Replace("\t", " ").Trim();
                    if (line.Length == 0 || line.Substring(0, 1) != "#")
                        if (line != "")
                        {
                            // Fields are read by position 1 to 7 in the order of the ProxyRule
                            // fields.
                            ProxyRule r = new ProxyRule();
                            r.AttribName = TextParser.GetTextParam(line, 1);
                            r.AttribValue = TextParser.GetTextParam(line, 2);
                            r.AuthServer = TextParser.GetTextParam(line, 3);
                            // A non-numeric port throws here, and because the catch sits outside
                            // the loop, this line and every later line are skipped.
                            r.AuthPort = Convert.ToInt32(TextParser.GetTextParam(line, 4));
                            r.AccServer = TextParser.GetTextParam(line, 5);
                            r.AccPort = Convert.ToInt32(TextParser.GetTextParam(line, 6));
                            // Convert.ToByte throws for a value outside 0 to 255, such as 300.
                            r.ValuePos = Convert.ToByte(TextParser.GetNumericParam(line, 7));
                            Rules.Add(r);
                        }
                }
            }
            catch (Exception e)
            {
                Settings.Instance.LogMessage(MessageMasks.PROXYINFO_ERROR + Utilities.GetAllErrorMessages(e),
                    System.Diagnostics.EventLogEntryType.Error);
            }
            finally
            {
                // The reader is closed whether or not parsing failed, and the trace then reports
                // how many rules were kept.
                if (s != null)
                    s.Close();
                s = null;
                System.Diagnostics.Trace.WriteLine("[D] Загружено правил ProxyInfo: " + Rules.Count);
            }
        }
    }
}
