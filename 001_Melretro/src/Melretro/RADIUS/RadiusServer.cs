/*
 * Runs the RADIUS server as a Windows service. OnStart hands off to a background thread that
 * checks a license file, then loads settings, NAS clients, the dictionary and proxy data in a
 * bounded retry loop. Only when every load succeeds does it create one UDP listener per configured
 * port and start each on its own thread. OnStop sets a shared stopping flag and stops the
 * listeners under the same lock the startup thread holds while starting them. Custom service
 * commands rerun single loaders, reset trace output or trigger the e-mail and maintenance jobs.
 * Those jobs are queued onto the thread pool by two timers that are rebuilt each time settings
 * load.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using System.Timers;
using BusLayer;
using Melretro.RADIUS.Common;
using Melretro.RADIUS.Listeners;
using Timer = System.Timers.Timer;

namespace Melretro.RADIUS
{
    /// <summary>
    /// Runs under the Service Control Manager; the ServiceName set in the constructor is also the
    /// name the service uses when it asks the SCM to stop itself.
    /// </summary>
    public class RadiusServer : ServiceBase
    {
        private IContainer components;
        /// <summary>
        /// Written by OnStop and read by the startup loop in ThreadMain; once true, the loop makes
        /// no further attempts and logs no start result.
        /// </summary>
        private bool stopping;

        /// <summary>
        /// Holds one UdpListener per configured port. ThreadMain fills and starts it and OnStop
        /// stops each entry, both while holding a lock on this list.
        /// </summary>
        List<UdpListener> listeners = new List<UdpListener>();

        /// <summary>
        /// Replaced by SchedulerNotifyByEmail each time it schedules; this first instance is only
        /// ever stopped.
        /// </summary>
        private Timer fNotifyEmailTimer = new Timer();
        /// <summary>
        /// Replaced by SchedulerMaintenance when an interval is configured; this first instance is
        /// only ever stopped.
        /// </summary>
        private Timer fMaintenanceTimer = new Timer();

        #region Construction and Destruction

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            AutoLog = false;
            ServiceName = "Melretro.RADIUS";
        }

        #endregion

        #region Starting and Stopping

        public RadiusServer()
        {
            // InitializeComponent sets a literal ServiceName, and the assignment below replaces it
            // with Settings.EventSourceName, the name later passed to ServiceController when the
            // service stops itself.
            InitializeComponent();
            AutoLog = false;
            ServiceName = Settings.EventSourceName;
        }

        /// <summary>
        /// When implemented in a derived class, executes when a Start command is sent to the service by the 
        /// Service Control Manager (SCM) or when the operating system starts (for a service that starts 
        /// automatically). Specifies actions to take when the service starts.
        /// </summary>
        /// <param name="args">Data passed by the start command.</param>
        protected override void OnStart(string[] args)
        {
            try
            {
                // Startup work runs on its own thread so that OnStart returns to the SCM at once;
                // license checks, loading and retries all happen in ThreadMain.
                var thread = new Thread(ThreadMain) { Name = "Main Service Thread" };
                thread.Start();
            }
            catch (Exception ex)
            {
                // Only a failure to create or start the thread reaches this catch; errors inside
                // ThreadMain are handled there.
                Settings.Instance.LogMessage("An error ocurred trying to starting the Service :: "
                                             + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);

                // Asking the SCM to stop this service by name leads to OnStop being called.
                var sc = new ServiceController(ServiceName);
                sc.Stop();
            }
        }

        /// <summary>
        /// When implemented in a derived class, executes when a Stop command is sent to the service by the
        /// Service Control Manager (SCM). Specifies actions to take when a service stops running.
        /// </summary>
        protected override void OnStop()
        {
            try
            {
                // Set before the listeners are stopped so the startup loop in ThreadMain stops
                // retrying and starts no listeners after them.
                stopping = true;

                // Taking the lock makes this wait while ThreadMain is still adding or starting
                // listeners, so every listener it started is stopped here.
                lock (listeners)
                    foreach (var networkHandler in listeners)
                        networkHandler.Stop();

                // Passing false closes the Debug trace file rather than deleting it.
                CloseTraceListeners(false);
                Settings.Instance.LogMessage("Melretro RADIUS Authentication service stopped successfully.", EventLogEntryType.Information);
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("An error ocurred trying to stop the services :: "
                                             + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
            }

        }

        /// <summary>
        /// Handles numeric commands sent to the service. Codes 130 to 136 each run one action on
        /// the calling thread; 145 is accepted with no action and no log entry; any other code is
        /// logged as a warning. Example: 133 reloads the dictionary and then logs [Re-load
        /// Dictionary].
        /// </summary>
        protected override void OnCustomCommand(int command)
        {
            base.OnCustomCommand(command);

            string msg = string.Empty;

            switch (command)
            {
                case 130:
                    msg = "Re-load Settings";
                    LoadSettings();
                    break;
                case 131:
                    msg = "Re-load NAS Clients";
                    // LoadNasClients empties Settings.Instance.Clients before refilling it, so the
                    // collection is empty for the duration of the reload.
                    LoadNasClients();
                    break;
                case 132:
                    msg = "Re-load Proxy";
                    LoadProxy();
                    break;
                case 133:
                    msg = "Re-load Dictionary";
                    LoadDictionary();
                    break;
                case 134:
                    msg = "Reset SQL Trace file";
                    ResetSQLTraceMessage();
                    break;
                case 135:
                    msg = "Send Email Notifications";
                    ManualNotifyEmail();
                    break;
                case 136:
                    msg = "Run Scheduled Maintenance";
                    // Calls the timer handler directly; it reads neither argument, so null is
                    // passed for both.
                    fMaintenanceTimer_Elapsed(null, null);
                    break;
                case 145:
                    break;
                default:
                    Settings.Instance.LogMessage("Unknown command recibed from Monitor: " + command, EventLogEntryType.Warning);
                    break;
            }

            // msg stays empty for 145 and for unknown codes, so only the actions above get an
            // information entry.
            if (msg != string.Empty)
            {
                Settings.Instance.LogMessage("Status information by Monitor: [" + msg + "]", EventLogEntryType.Information);
            }

        }

        #endregion

        #region Service Settings & Functions


        /// <summary>
        /// Runs once per service start, in this order: license check, then up to Retry_Count
        /// loading passes, then listener startup. Example with Retry_Count 3 and Retry_Delay_Sec
        /// 10: a failed pass logs attempt 1 of 3, sleeps 10 seconds and retries; after the third
        /// failure the loop ends and the service stops itself. With Retry_Count 0 or less the loop
        /// never runs and the service stops at once.
        /// </summary>
        private void ThreadMain()
        {
            Settings.Instance.LogMessage(Radius.VersionAndDate, EventLogEntryType.Information);

            var suspended = new TimeSpan(0, 0, Settings.Instance.Service.Retry_Delay_Sec);
            var retryAttempt = Settings.Instance.Service.Retry_Count;
            var attempt = 0;

            #region Obtain BusLayer Code

            // A code of 0 means some license check failed, and the service stops before anything
            // is loaded. Otherwise the code stays in Settings, where ActiveTraceMessages reads it
            // to describe the data layer.
            Settings.Instance.BusLayerCode = GetBusLayerCode();
            if (Settings.Instance.BusLayerCode == 0)
            {
                Settings.Instance.LogMessage("Check Melretro RADIUS Authentication Service License file.", EventLogEntryType.Error);
                var sc = new ServiceController(ServiceName);
                sc.Stop();
                return;
            }

            #endregion

            // Ends on success, on a stop request, or when attempt reaches retryAttempt.
            while (attempt < retryAttempt && !stopping)
            {
                try
                {
                    // Each loader after LoadSettings runs only while LoadException is still null,
                    // so the first recorded failure skips the rest of the pass. Exceptions thrown
                    // by LoadDictionary or LoadProxy go to the catch below instead.
                    LoadSettings();
                    if (Settings.Instance.LoadException == null)
                    {
                        LoadNasClients();
                    }

                    if (Settings.Instance.LoadException == null)
                    {
                        LoadDictionary();
                    }

                    if (Settings.Instance.LoadException == null)
                    {
                        LoadProxy();
                    }

                    Trace.Flush();
                    if (Settings.Instance.LoadException == null)
                    {
                        // Listeners are created only after every load has succeeded. On a failed
                        // pass no ports are added, so a later pass does not find listeners left
                        // over from it.
                        // Under the lock OnStop stops them, so a stop that came first starts none.
                        lock (listeners)
                        {
                            // A stop that arrived during loading leaves the loop without creating
                            // listeners; the stopping check after the loop then suppresses both
                            // outcome messages.
                            if (stopping)
                                break;
                            // Authentication ports are added before accounting ports, so their
                            // threads are started first.
                            AddPorts(Settings.Instance.Network.Auth_Ports);
                            AddPorts(Settings.Instance.Network.Acct_Ports);

                            foreach (var networkHandler in listeners)
                            {
                                // Each listener's Run method gets its own thread named after its
                                // port, and the thread is not awaited.
                                var thread = new Thread(networkHandler.Run);
                                thread.Name = "Network Thread " + networkHandler.GetPort();
                                thread.Start();

                            }
                        }
                        // Breaking out here leaves attempt below retryAttempt, which selects the
                        // success message after the loop.
                        break;
                    }
                    // Counts a pass in which a loader recorded LoadException without throwing.
                    attempt++;
                    Settings.Instance.LogMessage("An error ocurred trying to initialize the server. " +
                        String.Format("waiting {0} seconds to attempt {1} of {2} to start server...", suspended.TotalSeconds, attempt, retryAttempt), EventLogEntryType.Warning);
                    // The delay is taken after every failed pass, including the last, before the
                    // loop condition is checked again.
                    Thread.Sleep(suspended);
                    // Cleared so that this pass's failure does not gate the loaders of the next
                    // pass.
                    Settings.Instance.LoadException = null;
                }
                catch (Exception ex)
                {
                    // A thrown exception is handled the same way as a recorded failure: the error
                    // is logged, the attempt is counted, the thread waits and LoadException is
                    // cleared.
                    Settings.Instance.LogMessage("An error ocurred trying to initialize the server." +
                        Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                    attempt++;
                    Settings.Instance.LogMessage("An error ocurred trying to initialize the server. " +
                        String.Format("waiting {0} seconds to attempt {1} of {2} to start server...", suspended.TotalSeconds, attempt, retryAttempt), EventLogEntryType.Warning);
                    Thread.Sleep(suspended);
                    Settings.Instance.LoadException = null;
                }
            }

            // After a stop request neither outcome is logged, because OnStop writes its own
            // message.
            if (!stopping)
            {
                if (attempt >= retryAttempt)
                {
                    Settings.Instance.LogMessage("Can not initialize the server. Service will be stopped.", EventLogEntryType.Error);
                    var sc = new ServiceController(ServiceName);
                    sc.Stop();
                }
                else
                {
                    // The version logged here is the assembly version, the same value
                    // GetBusLayerCode compares against the license.
                    var v = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    Settings.Instance.LogMessage("Melretro RADIUS Authentication service " + v + " started successfully.", EventLogEntryType.Information);
                }
            }

        }

        /// <summary>
        /// Turns a comma-separated port string into UdpListener entries. Entries that do not parse
        /// as Int32 are skipped, and duplicates are not filtered. Example: "100,abc,200" adds
        /// listeners for 100 and 200. The caller in ThreadMain holds the lock on listeners.
        /// </summary>
        private void AddPorts(string ports)
        {
            if (ports == "")
            {
                return;
            }
            string[] portList = ports.Split(',');
            foreach (var port in portList)
            {
                int iPort = 0;
                // TryParse with default styles accepts surrounding whitespace, so "100, 200" also
                // yields two ports.
                if (Int32.TryParse(port, out iPort))
                {
                    listeners.Add(new UdpListener(iPort));
                }
            }

        }

        /// <summary>
        /// Reads the license file in the base directory and returns a nonzero code only when every
        /// check passes; each failure logs its reason and returns 0. The text is split on '~' and
        /// its fields are used by position: 1 against the hardware hash, 2 against the customer
        /// constant, 3 against the assembly version, 5 as an optional expiry, and 4 as the returned
        /// code.
        /// </summary>
        private byte GetBusLayerCode()
        {
            byte busCode = 0;

            string licPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ServerConfigures.LicenseFile);

            try
            {
                #region Check License File

                if (!File.Exists(licPath))
                {
                    Settings.Instance.LogMessage("License file [" + ServerConfigures.LicenseFile + "] does not exist.", EventLogEntryType.Error);
                    return 0;
                }

                var reader = new StreamReader(licPath);
                var licContent = reader.ReadToEnd();
                reader.Close();
                reader = null;

                // LicenseIsValid checks the whole text before any field is read by index.
                if (!Licensing.LicenseIsValid(licContent))
                {
                    Settings.Instance.LogMessage(
                        "The Melretro RADIUS Authentication Service does not have a valid License file.",
                        EventLogEntryType.Error);
                    return 0;
                }
                // If the text has fewer fields than an index used below, the read throws
                // IndexOutOfRangeException and the catch returns 0.
                var flag = licContent.Split(Convert.ToChar("~"));

                if (flag[1] != Licensing.GetNewHardwareHash())
                {
                    Settings.Instance.LogMessage("The License file does not match with Hardware Hash.",
                        EventLogEntryType.Error);
                    return 0;
                }

                if (flag[2] != ServerConfigures.LISENCE_Customer)
                {
                    Settings.Instance.LogMessage("The License file does not match with this customer.",
                        EventLogEntryType.Error);
                    return 0;
                }

                if (flag[3] != Assembly.GetExecutingAssembly().GetName().Version.ToString())
                {
                    Settings.Instance.LogMessage(
                        "The License file does not match with the version of Melretro RADIUS Authentication Service.",
                        EventLogEntryType.Error);
                    return 0;
                }

                // An empty expiry field means no expiry and is stored as DateTime.MaxValue.
                // Otherwise the date parses to midnight at the start of that day, so the license
                // is refused from that moment on. A date in any other format throws, which yields
                // 0.
                if (flag[5] != string.Empty)
                {
                    var expirationDate = DateTime.ParseExact(flag[5], "yyyy-MM-dd", CultureInfo.InvariantCulture);
                    if (expirationDate < DateTime.Now)
                    {
                        Settings.Instance.LogMessage("The License has expired.", EventLogEntryType.Error);
                        return 0;
                    }

                    // The expiry is stored on PacketHandler only after it has passed the check.
                    PacketHandler.ExpiresAt = expirationDate;
                }
                else
                {
                    PacketHandler.ExpiresAt = DateTime.MaxValue;
                }

                #endregion

                // Convert.ToByte throws for text that is not numeric or lies outside 0 to 255; the
                // catch then returns 0, the same as a failed check.
                busCode = Convert.ToByte(flag[4]);
            }
            catch (Exception ex)
            {
                busCode = 0;
                Settings.Instance.LogMessage("Error verifying License :: " + Utilities.GetAllErrorMessages(ex),
                    EventLogEntryType.Error);
            }
            return busCode;
        }


        /// <summary>
        /// Carga la configuracion guardada.
        /// </summary>
        private void LoadSettings()
        {
            // The trace listeners are closed first so that ActiveTraceMessages can add them again
            // from the new settings without creating a second Debug listener. The method returns
            // before tracing, column and scheduler setup when LoadException is set. An exception
            // from Settings.Load itself is logged here and not rethrown.
            CloseTraceListeners(false);

            try
            {
                Settings.Instance.Load();
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("An error ocurred trying to Load Settings. " + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
            }

            if (Settings.Instance.LoadException != null)
            {
                return;
            }

            ActiveTraceMessages();


            //Debug to File
            if (Settings.Instance.Radius.PacketLog != Settings.PacketLogType.None)
            {
                //Leer el archivo con la columnas
                Settings.Instance.LogColumns.Clear();
                // Reads Logs\RADIUS.Log under the base directory. Tabs become four spaces, lines
                // are trimmed, and blank lines and lines starting with # are skipped. Each
                // remaining line adds TextParser.GetTextParam(line, 1) to LogColumns, which is
                // cleared first so that a reload replaces the columns.
                StreamReader stream = null;
                try
                {
                    stream = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\RADIUS.Log");
                    //Adicionar las columnas
                    while (true)
                    {
                        string line = stream.ReadLine();
                        if (line == null) break;
                        line = line.Replace("\t", "    ").Trim();
                        //Omitir los comentarios
                        if (!line.StartsWith("#"))
                        {
                            //procesar la linea
                            if (line != "")
                            {
                                Settings.Instance.LogColumns.Add(TextParser.GetTextParam(line, 1));
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    // A missing or unreadable column file is logged but does not set
                    // LoadException, so startup continues with whatever columns were read.
                    Settings.Instance.LogMessage("An error ocurred trying to read Columns of packet log " +
                                                 Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                }
                finally
                {
                    if (stream != null) stream.Close();
                    stream = null;
                    // The column count is traced even when reading failed.
                    Trace.WriteLine("Total Log Columns: " + Settings.Instance.LogColumns.Count);
                }
            }

            // Both schedulers rebuild their timers from the settings just loaded.
            SchedulerNotifyByEmail();

            SchedulerMaintenance();

            try
            {
                if (Settings.Instance.Protocol.EAP_TLS)
                {
                    // LoadCertifiacte only writes a trace line.
                    LoadCertifiacte();
                }
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("An error ocurred trying to Load Settings. " + ex.Message,
                    EventLogEntryType.Error);
            }
        }

        /// <summary>
        /// Carga la lista de clientes RADIUS.
        /// </summary>
        private void LoadNasClients()
        {
            // Empties Clients, then fills it from Business.LoadClients when LoadClientsFromAPI is
            // set, otherwise from NasFile.txt in the base directory. A failure sets LoadException
            // so that ThreadMain retries, while an empty result is only logged.
            Trace.Write("Reading NAS clients from Database...");

            Settings.Instance.Clients.Clear();

            // Names the source in the error message; it is set at the start of each branch so that
            // a failure reports the source in use.
            string from = string.Empty;

            try
            {
                if (Settings.Instance.Service.LoadClientsFromAPI)
                {
                    from = "Database";
                    var srv = new Business();
                    Settings.Instance.Clients = srv.LoadClients();
                    // A null result is replaced by an empty collection so that the Count check
                    // below has an object to read.
                    if (Settings.Instance.Clients == null)
                    {
                        Settings.Instance.Clients = new ClientCollection();
                    }
                }
                else
                {
                    from = "NasFile.txt";
                    using (var reader = new StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, from)))
                    {
                        while (!reader.EndOfStream)
                        {
                            var line = reader.ReadLine();
                            if (line == null)
                            {
                                break;
                            }
                            // Tabs are replaced before splitting, so in practice fields are
                            // separated by spaces.
                            line = line.Replace("\t", "    ").Trim();
                            if (!line.StartsWith("#") && line != "")
                            {
                                // Splits into at most three parts: the key, a second value and an
                                // optional integer. Example: "a b 2" gives ClientInfo("a", "b",
                                // 2), and "a b" gives position 0. A line with only one field, or a
                                // non-numeric third field, throws; this ends the read with the
                                // clients added so far and sets LoadException.
                                var parameters = line.Split("\t ".ToCharArray(), 3);
                                var securityDescriptorPosition = 0;
                                if (parameters.Length == 3)
                                {
                                    securityDescriptorPosition = int.Parse(parameters[2]);
                                }
                                Settings.Instance.Clients.Add(parameters[0], new ClientInfo(parameters[0].Trim(), parameters[1].Trim(), securityDescriptorPosition));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("An error ocurred loading the client list from " + from + ": " + Utilities.GetAllErrorMessages(ex),
                    EventLogEntryType.Error);
                Settings.Instance.LoadException = ex;
            }

            // An empty list does not set LoadException, so startup proceeds.
            if (Settings.Instance.Clients.Count == 0)
            {
                Settings.Instance.LogMessage(
                    "The client list does not have any data. The proxy will always reject requests..",
                    EventLogEntryType.Error);
            }

            Trace.WriteLine(Settings.Instance.Clients.Count + " Clients");
            Trace.Flush();
        }

        private void LoadDictionary()
        {
            Trace.Write("Loading dictionary...");
            // Exceptions from Dictionary.Load are not caught here; during startup, ThreadMain's
            // catch counts them as a failed attempt.
            Dictionary.Load();
            Trace.WriteLine("Done");
            Trace.Flush();
        }

        private void LoadProxy()
        {
            // Does nothing unless EnableProxy is set; exceptions from ProxyInfo.load go to the
            // caller.
            if (Settings.Instance.Radius.EnableProxy)
            {
                Trace.Write("Loading proxy settings");
                ProxyInfo.load();
                Trace.Flush();
            }
        }

        private void LoadCertifiacte()
        {
            Trace.Write("Loading certificate...");
        }

        /// <summary>
        /// Prepara los LOGS del sistema
        /// </summary>
        private void ActiveTraceMessages()
        {
            //Configurar el tipo de Log
            if (Settings.Instance.Log.LogMode.TraceError)
            {
                // Adds a file listener named Debug and, when Log_Errors_In_DB is set, a database
                // listener named Errors. CloseTraceListeners and ResetSQLTraceMessage find these
                // listeners by those names. Nothing is added unless TraceError is on.
                try
                {
                    //Configurar Log de ERRORES en Archivo
                    Trace.Listeners.Add(new FileTraceListener("Debug"));
                    DbTraceListener db = null;

                    if (Settings.Instance.Log.Log_Errors_In_DB)
                    {
                        db = new DbTraceListener("Errors");
                        Trace.Listeners.Add(db);
                    }

                    //Obtener la explicacion de la version actual
                    string messageVesion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                    string busLayerDesc = string.Empty;
                    // Codes other than 1 and 255 leave the description empty in the header.
                    switch (Settings.Instance.BusLayerCode)
                    {
                        case 1:
                            {
                                busLayerDesc = "SQL Server";
                                break;
                            }
                        case 255:
                            {
                                busLayerDesc = "Test";
                                break;
                            }
                    }
                    Trace.WriteLine("==================================================================");

                    Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError, "Melretro RADIUS Authentication LOG started [v: " +
                                                                                messageVesion + "]  [dal: " +
                                                                                busLayerDesc + "]");

                    Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError,
                                      DateTime.Now + " ##### Debug Activated in "
                                      + Settings.Instance.Log.LogMode.Level + " #####");
                    // Any level other than Error writes this warning to the event log, using the
                    // Debug listener's LogFolder.
                    if (Settings.Instance.Log.LogMode.Level != TraceLevel.Error)
                    {
                        Settings.Instance.LogMessage(
                            "An SQL error ocurred and the file trace [" + ((FileTraceListener)Trace.Listeners["Debug"]).LogFolder + "]"
                            + "  could not be opened, server might could not work correctly." + " (TraceMode = "
                            + Settings.Instance.Log.LogMode.Level, EventLogEntryType.Warning);

                    }

                }
                catch (Exception ex)
                {
                    Settings.Instance.LogMessage("An error ocurred activating the trace messages :: "
                                                 + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                }
                finally
                {
                    Trace.Flush();
                }
            }
        }

        /// <summary>
        /// Cierra el archivo Debug, y lo elimina si asi se solicita
        /// </summary>
        /// <param name="deleteFile">Indica si se desea eliminar el archivo</param>
        private void CloseTraceListeners(bool deleteFile)
        {
            // Does nothing when TraceError is off. The closing lines are written and flushed
            // before the Debug listener is closed, so they reach its file.
            if (Settings.Instance.Log.LogMode.TraceError)
            {
                Trace.WriteLine(DateTime.Now + " ##### Debug Stopped  #####");
                //Cerra y eliminar el log
                Trace.WriteLine("==================================================================");
                Trace.Flush();

                //Buscar el listenner donde se graban todos los errores
                var fileListener = (FileTraceListener)Trace.Listeners["Debug"];
                if (fileListener != null)
                {
                    // When deleteFile is true, DeleteCurrentFile removes the current file instead
                    // of closing it; ResetSQLTraceMessage relies on this to start a fresh file.
                    if (deleteFile)
                        fileListener.DeleteCurrentFile();
                    else
                        fileListener.Close();
                    Trace.Listeners.Remove("Debug");
                }

                if (Settings.Instance.Log.Log_Errors_In_DB)
                {
                    Trace.Listeners.Remove("Errors");
                }
            }
        }

        /// <summary>
        /// Truncates the Errors database listener, deletes the Debug file, then adds fresh
        /// listeners. LogMode is read before and written back afterwards, so the mode in effect
        /// before the reset is kept whatever the calls in between assign. If no Errors listener is
        /// registered, the lookup gives null, the Truncate call throws, and the error is logged.
        /// </summary>
        private void ResetSQLTraceMessage()
        {
            var logmode=Settings.Instance.Log.LogMode;
            try
            {
                if (Settings.Instance.Log.Log_Errors_In_DB)
                    ((DbTraceListener)Trace.Listeners["Errors"]).Truncate();

                CloseTraceListeners(true);
                ActiveTraceMessages();
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("An error ocurred restarting the SQL LOG :: " + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
            }
            Settings.Instance.Log.LogMode = logmode;
        }

        #endregion

        #region Scheduling

        /// <summary>
        /// Prepara las notificaciones por correo
        /// </summary>
        private void SchedulerNotifyByEmail()
        {
            // The current timer is stopped first, so disabling notifications leaves none running
            // and rescheduling replaces the old timer.
            fNotifyEmailTimer.Stop();

            if (!Settings.Instance.Notifications.Enabled) return;

            //Signar el metodo de intervalo
            var notifystart = DateTime.Parse(Settings.Instance.Notifications.Start_Time);
            // Start_Time is parsed with DateTime.Parse, and only its time of day is used.
            var segNotifyStart = Convert.ToInt32(notifystart.TimeOfDay.TotalSeconds);
            var segCurrentTime = Convert.ToInt32(DateTime.Now.TimeOfDay.TotalSeconds);
            // Gives the seconds until the start time today. Example: start 08:00 and now 09:00
            // give 28800 - 32400 = -3600, and adding 86399 gives 82799 seconds, just under 23
            // hours. A start time equal to now also gets the added span.
            var segInternval = segNotifyStart - segCurrentTime;

            if (segInternval <= 0)
                segInternval = segInternval + 86399;

            // The timer would repeat at this interval, but each Elapsed call ends in
            // SchedulerNotifyByEmail, which stops it and builds a new one for the next start time.
            fNotifyEmailTimer = new Timer(segInternval * 1000);
            fNotifyEmailTimer.Elapsed += fNotifyEmailTimer_Elapsed;

            var spanInterval = TimeSpan.FromSeconds(segInternval);

            Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError, "Notification sheduled on " +
                spanInterval.Hours + " hours, " +
                spanInterval.Minutes + " minutes " +
                spanInterval.Seconds + " secounds....");
            Trace.Flush();

            fNotifyEmailTimer.Start();

        }

        private void fNotifyEmailTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            ManualNotifyEmail();
        }

        /// <summary>
        /// Queues Business.NotifyByEmail on the thread pool and returns without waiting, so the
        /// closing trace line marks the queueing, not the sending. The finally block reschedules
        /// even if queueing throws. This also runs for custom command 135, which moves the next
        /// timed run to the next start time.
        /// </summary>
        private void ManualNotifyEmail()
        {
            Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError, DateTime.Now + " Начали отправлять уведомление по.");
            var bus = new Business();

            try
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(bus.NotifyByEmail));
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("Notify email:" + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
            }
            finally
            {
                Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError, DateTime.Now + " Конец Notify by email.");
                Trace.Flush();

                SchedulerNotifyByEmail();
            }


        }

        /// <summary>
        /// Prepara el mantenimiento programado
        /// </summary>
        private void SchedulerMaintenance()
        {
            // Stops the previous timer; an interval of 0 or less leaves maintenance unscheduled.
            fMaintenanceTimer.Stop();

            var miliseconds = Settings.Instance.Service.MaintenanceTimerIntervals;

            if (miliseconds > 0)
            {
                // MaintenanceTimerIntervals is multiplied by 1000 to give the Timer interval in
                // milliseconds, so 60 gives 60000 ms. The timer repeats until the next
                // SchedulerMaintenance call stops it.
                fMaintenanceTimer = new Timer(miliseconds * 1000);
                fMaintenanceTimer.Elapsed += fMaintenanceTimer_Elapsed;
                fMaintenanceTimer.Start();
            }
        }

        /// <summary>
        /// Queues Business.ScheduledMaintenance on the thread pool and returns at once. Custom
        /// command 136 also calls this handler directly with null arguments, which are not read.
        /// Unlike the notification handler, it does not reschedule, because its timer repeats on
        /// its own.
        /// </summary>
        private void fMaintenanceTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceVerbose, DateTime.Now + " Start Schedule Maintenance....");

            var bus = new Business();
            try
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(bus.ScheduledMaintenance));
            }
            catch (Exception ex)
            {
                Settings.Instance.LogMessage("Scheduled Maintenanct error:" + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
            }
            finally
            {
                Trace.Flush();
            }
        }

        #endregion
    }
}
