/*
 * Holds the RADIUS service's configuration as one process-wide singleton that is read from, and
 * written back to, an XML file in the application base directory. The static constructor builds
 * the instance with defaults, points its event log at a source name, calls Load to overlay
 * whatever the file holds, and calls Save to write the file when nothing was loaded. Nested
 * section classes (service, network, RADIUS, protocols, MPPE, notifications, VoIP, logging) are
 * the serialized parts, and the XmlIgnore fields stay in memory only. Load and Save lock on the
 * instance, and a lazily built counter set publishes request statistics through Windows
 * performance counters.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Configuration; //this is just for get App.Config

namespace Melretro.RADIUS.Common
{
    /// <summary>
    /// Summary description for Settings.
    /// </summary>
    [Serializable()]
    public sealed partial class Settings : IDisposable
    {
        #region Singleton
        /// <summary>
        /// Builds every section with its default values so that a missing file or an absent element
        /// still leaves usable settings; the static constructor calls it to create the singleton.
        /// </summary>
        private Settings()
        {
            Radius = new RadiusSettings();

            // The default rule is added here, not in RadiusSettings: loading the file appends its
            // rules to the list that constructor makes, so a rule made there could not be removed.
            UserNameException ExProxyUser = new UserNameException();
            ExProxyUser.EvalAttribute = "Tunnel-Client-Endpoint";
            ExProxyUser.EvalType = Enums.EvaluationType.NotExist;
            ExProxyUser.EvalValue = "";
            Radius.UserNameExceptions.Add(ExProxyUser);

            Protocol = new ProtocolSettings();
            MPPE = new MPPESettings();
            Notifications = new NotificationSettings();
            Service = new ServiceSettings();
            Log = new LogSettings();
            VoIP = new VoIPSettings();
            Network = new NetworkSettings();
            Clients = new ClientCollection();
            // The EventLog starts with neither a log name nor a source; the static constructor
            // sets both before anything is written through LogMessage.
            RadiusLog = new EventLog();
            LogColumns = new ArrayList();
        }

        /// <summary>
        /// The order matters: instance must be assigned before EventSourceName, Load or Save run,
        /// because each of them reads the singleton.
        /// </summary>
        static Settings()
        {
            instance = new Settings();

            // DebugMode is still at its default false at this point, so the entry log is set to
            // EventLogName on every start.
            if (!Instance.DebugMode)
                instance.RadiusLog.Log = EventLogName;

            // EventSourceName reads instance.DebugMode, which is why this comes after the
            // assignment above.
            instance.RadiusLog.Source = EventSourceName;

            // Initilaze settings
            instance.Load();

            // Load sets DebugMode to true once a file has been deserialized, so this Save writes
            // the defaults back only when no file existed or loading threw.
            if (!instance.DebugMode)
                instance.Save();
        }
        #endregion

        #region Constants

        public const string EventLogName = @"Melretro RADIUS Server Events";

        /// <summary>
        /// Assigned once in the static constructor; Load and Save also lock on this object.
        /// </summary>
        private static readonly Settings instance;

        /// <summary>
        /// Resolves the source name: the fixed default in debug mode, otherwise the EventSource app
        /// setting if the config file exists and has that key, otherwise the same default.
        /// </summary>
        [XmlIgnore]
        public static string EventSourceName
        {
            get
            {
                string sourceName;

                // This opens the configuration belonging to the assembly that holds Settings, not
                // necessarily the running executable's.
                System.Configuration.Configuration config = ConfigurationManager.OpenExeConfiguration(Assembly.GetAssembly(typeof(Settings)).Location);

                if (instance.DebugMode)
                    sourceName = "Melretro RADIUS Server"; // Put the source name of the system if it is on debug mode
                // so not to create problem when trying to create a source that already exist

                else if (config.HasFile)
                {
                    if (config.AppSettings.Settings["EventSource"] != null)
                        sourceName = config.AppSettings.Settings["EventSource"].Value;

                    else
                        sourceName = "Melretro RADIUS Server";
                }
                else
                {
                    sourceName = "Melretro RADIUS Server";
                }
                return sourceName;
            }
        }

        #endregion

        #region Serializable classes

        /// <summary>
        /// Timing and connection values for the service; the defaults are 10 seconds between
        /// retries, 5 retries and a maintenance interval of 3600 seconds.
        /// </summary>
        [Serializable()]
        public class ServiceSettings
        {
            //Settings for service recinect time
            public int Retry_Delay_Sec;
            public int Retry_Count;

            //To set time of timer for jobbb 3600 second = 1 hour
            public int MaintenanceTimerIntervals;
            public bool LoadClientsFromAPI; // Load ClientsName <=> MachunID from API

            public string ConnectionString;

            public ServiceSettings()
            {
                ConnectionString = "Data Source=192.168.1.207\\SQLEXPRESS;Initial Catalog=RadiusServer;Persist Security Info=True;User ID=EXAMPLE;Password=YOUR_PASSWORD;";
                Retry_Delay_Sec = 10;
                Retry_Count = 5;
                MaintenanceTimerIntervals = 3600;
                LoadClientsFromAPI = true;
            }
        }

        [Serializable()]
        public partial class LogSettings
        {
            public bool Log_Errors_In_DB;

            public LogSettings()
            {
                LogMode = new MelretroTraceSwitch();
            }
        }

        /// <summary>
        /// Ports are held as comma-separated text, so "1812,1645" names two authentication ports;
        /// an empty ServerIP and SMTP_Server are the defaults.
        /// </summary>
        [Serializable()]
        public class NetworkSettings
        {
            public string ServerIP;
            public string Auth_Ports;
            public string Acct_Ports;

            public string SMTP_Server;

            public NetworkSettings()
            {
                ServerIP = String.Empty;
                Auth_Ports = "1812,1645";
                Acct_Ports = "1813,1646";
                SMTP_Server = String.Empty;
            }
        }

        [Serializable()]
        public class RadiusSettings
        {
            #region Constructor

            /// <summary>
            /// Starts with no exception rule; the Settings constructor adds the default one.
            /// </summary>
            public RadiusSettings()
            {
                UserNameAttribute = "User-Name";

                UserNameExceptions = new List<UserNameException>();
            }

            #endregion

            #region Variables

            /// <summary>
            /// None of these fields is set by the constructor, so the interim interval is 0, every
            /// flag is false and PacketLog is None until the file supplies values.
            /// </summary>
            public uint Acct_Interim_Interval;
            public bool EnableProxy;
            public bool BySeconds;
            public bool Enable_Disconnect_Message;
            public bool Enable_CoA_Request;
            public PacketLogType PacketLog;

            public bool EnableCustomAttributes;
            public string UserNameAttribute;
            public List<UserNameException> UserNameExceptions;

            #endregion
        }

        /// <summary>
        /// this class deflines the user name exceptions
        /// </summary>
        [Serializable()]
        public class UserNameException
        {
            #region Variables

            /// <summary>
            /// Backing fields for the public properties below; XmlSerializer reads and writes the
            /// properties, not these private fields.
            /// </summary>
            private string EvalAttributeValue;
            private Enums.EvaluationType EvalTypeValue;
            private string EvalValueValue;
            private string UserNameAttributeValue;
            private bool CheckPasswordValue;

            #endregion

            #region Properties

            public string EvalAttribute
            {
                get
                {
                    return EvalAttributeValue;
                }
                set
                {
                    EvalAttributeValue = value;
                }
            }

            public Enums.EvaluationType EvalType
            {
                get
                {
                    return EvalTypeValue;
                }
                set
                {
                    EvalTypeValue = value;
                }
            }

            public string EvalValue
            {
                get
                {
                    return EvalValueValue;
                }
                set
                {
                    EvalValueValue = value;
                }
            }

            public string UserNameAttribute
            {
                get
                {
                    return UserNameAttributeValue;
                }
                set
                {
                    UserNameAttributeValue = value;
                }
            }

            public bool CheckPassword
            {
                get
                {
                    return CheckPasswordValue;
                }
                set
                {
                    CheckPasswordValue = value;
                }
            }

            #endregion

            #region Constructor

            /// <summary>
            /// A new rule tests that its attribute exists and checks the password; EvalAttribute,
            /// EvalValue and UserNameAttribute stay null until assigned.
            /// </summary>
            public UserNameException()
            {
                EvalTypeValue = Enums.EvaluationType.Exist;
                CheckPasswordValue = true;
            }

            #endregion
        }

        /// <summary>
        /// By default PAP, CHAP, MS-CHAP, MS-CHAPv2 and EAP-MD5 are on, while EAP-TLS, EAP-MSCHAPv2
        /// and the digest draft stay off because nothing sets them.
        /// </summary>
        [Serializable()]
        public class ProtocolSettings
        {
            public bool PAP;
            public bool CHAP;
            public bool MSCHAP;
            public bool MSCHAP2;
            public bool EAP_MD5;
            public bool EAP_TLS;
            public bool EAP_MSCHAP_V2;
            public bool DIGEST_DRAFT;

            public ProtocolSettings()
            {
                PAP = true;
                CHAP = true;
                MSCHAP = true;
                MSCHAP2 = true;
                EAP_MD5 = true;
            }
        }

        /// <summary>
        /// Encryption is on by default with both 40-bit and 128-bit keys allowed and Policy set to
        /// 1.
        /// </summary>
        [Serializable()]
        public class MPPESettings
        {
            public MPPESettings()
            {
                this.Enabled = true;
                this.Policy = 1;
                this.MPPE_40 = true;
                this.MPPE_128 = true;
            }

            public bool Enabled;
            public byte Policy;
            public bool MPPE_40;
            public bool MPPE_128;
        }

        /// <summary>
        /// Notifications are off by default; Start_Time is a time-of-day string in
        /// hours:minutes:seconds form, and the credit threshold is a decimal amount.
        /// </summary>
        [Serializable()]
        public class NotificationSettings
        {
            public NotificationSettings()
            {
                this.Enabled = false;
                this.Start_Time = "00:00:00";
                this.Days_Befor = 1;
                this.Credit_Lessthan = 5; // Dolar
            }

            public bool Enabled;
            public string Start_Time;
            public int Days_Befor;
            public decimal Credit_Lessthan;
        }

        /// <summary>
        /// Disconnect_Causes_Charged is a semicolon-separated list, so "17;31;38" holds three
        /// codes; Check_Password defaults to false.
        /// </summary>
        [Serializable()]
        public class VoIPSettings
        {
            public VoIPSettings()
            {
                Disconnect_Causes_Charged = "17;31;38";
                Call_Origin = "originate";
                Call_Type = "Telephony";
            }

            public string Disconnect_Causes_Charged;
            public bool Check_Password;
            public string Call_Origin;
            public string Call_Type;
        }

        #endregion

        #region Perfonmance Counters

        /// <summary>
        /// Null until Counters is first read, so performance counters are only created or opened on
        /// demand.
        /// </summary>
        private MelretroCounters countersVal;

        /// <summary>
        /// The first read builds a MelretroCounters, which may create the category and resets every
        /// counter to zero; later reads return that same object.
        /// </summary>
        public MelretroCounters Counters
        {
            get
            {
                if (countersVal == null)
                {
                    countersVal = new MelretroCounters();
                }
                return countersVal;
            }
        }

        /// <summary>
        /// Six counters in one single-instance category; callers increment the public fields
        /// directly.
        /// </summary>
        public class MelretroCounters
        {
            /// <summary>
            /// The counters are opened writable, and every one is reset to zero whenever a new
            /// MelretroCounters is built.
            /// </summary>
            public MelretroCounters()
            {
                // No installer registers the category, so the first use does.
                if (!PerformanceCounterCategory.Exists("Melretro.RADIUS Server"))
                {
                    CounterCreationDataCollection counters = new CounterCreationDataCollection();
                    // The NumberOfItems32 counters show their raw count, while the
                    // RateOfCountsPerSecond32 counter is shown as the change between two samples
                    // divided by the seconds between them.
                    counters.Add(new CounterCreationData("Melretro_Requests_Total", "Requests received", PerformanceCounterType.NumberOfItems32));
                    counters.Add(new CounterCreationData("Melretro_Requests_PerSecond", "Requests per second", PerformanceCounterType.RateOfCountsPerSecond32));
                    counters.Add(new CounterCreationData("Melretro_AuthRequests_Total", "Authentication requests", PerformanceCounterType.NumberOfItems32));
                    counters.Add(new CounterCreationData("Melretro_AccRequests_Total", "Accounting requests", PerformanceCounterType.NumberOfItems32));
                    counters.Add(new CounterCreationData("Melretro_Accepted_Total", "Accepted requests", PerformanceCounterType.NumberOfItems32));
                    counters.Add(new CounterCreationData("Melretro_Rejected_Total", "Rejected requests", PerformanceCounterType.NumberOfItems32));
                    PerformanceCounterCategory.Create("Melretro.RADIUS Server", "Melretro RADIUS Server", PerformanceCounterCategoryType.SingleInstance, counters);
                }

                // The false argument opens each counter writable, which is needed both for setting
                // RawValue below and for incrementing later.
                Total = new PerformanceCounter("Melretro.RADIUS Server", "Melretro_Requests_Total", false);
                PerSecond = new PerformanceCounter("Melretro.RADIUS Server", "Melretro_Requests_PerSecond", false);
                Authentication = new PerformanceCounter("Melretro.RADIUS Server", "Melretro_AuthRequests_Total", false);
                Accounting = new PerformanceCounter("Melretro.RADIUS Server", "Melretro_AccRequests_Total", false);
                Accepted = new PerformanceCounter("Melretro.RADIUS Server", "Melretro_Accepted_Total", false);
                Rejected = new PerformanceCounter("Melretro.RADIUS Server", "Melretro_Rejected_Total", false);
                Total.RawValue = 0;
                PerSecond.RawValue = 0;
                Authentication.RawValue = 0;
                Accounting.RawValue = 0;
                Accepted.RawValue = 0;
                Rejected.RawValue = 0;
            }

            public PerformanceCounter Total;
            public PerformanceCounter PerSecond;
            public PerformanceCounter Authentication;
            public PerformanceCounter Accounting;
            public PerformanceCounter Accepted;
            public PerformanceCounter Rejected;
        }

        #endregion

        #region PacketTypes
        /// <summary>
        /// Flags can be combined, so Authentication | AccountingStop has the value 1 + 4 = 5, and
        /// None (0) turns packet logging off.
        /// </summary>
        [Flags]
        public enum PacketLogType
        {
            None = 0,
            Authentication = 1,
            AccountingStart = 2,
            AccountingStop = 4,
            AccountingOther = 8,
            Forwarded = 16
        }

        #endregion

        #region Properties

        /// <summary>
        /// These public fields are the sections XmlSerializer writes as child elements of the
        /// Settings root and reads back in Load.
        /// </summary>
        public ServiceSettings Service;
        public LogSettings Log;
        public NetworkSettings Network;
        public RadiusSettings Radius;
        public ProtocolSettings Protocol;
        public MPPESettings MPPE;
        public NotificationSettings Notifications;
        public VoIPSettings VoIP;

        /// <summary>
        /// The settings XML is stored as the service executable's .config file in the application
        /// base directory, and both Load and Save() use this path.
        /// </summary>
        private string SettingsFilePath()
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Melretro.RADIUS.Service.exe.config");
        }

        /// <summary>
        /// The XmlIgnore fields are never written to the file, and Load does not copy them from the
        /// deserialized object, so a reload leaves their in-memory values as they were;
        /// LoadException holds the last failure from either Load or Save.
        /// </summary>
        [XmlIgnore]
        public Exception LoadException;
        [XmlIgnore]
        public ClientCollection Clients;
        [XmlIgnore]
        public EventLog RadiusLog;
        [XmlIgnore]
        public byte[] CertCache;
        [XmlIgnore]
        public byte BusLayerCode;
        [XmlIgnore]
        public ArrayList LogColumns;

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns the object built by the static constructor; reading it first triggers that
        /// constructor and so a Load.
        /// </summary>
        public static Settings Instance
        {
            get
            {
                return instance;
            }
        }

        // Event Log
        public void LogMessage(string Message, EventLogEntryType EventType)
        {
            // Writes to the event log and then to the trace log; any exception from either is
            // swallowed, so logging can never break the caller, and a failure in the first write
            // also skips the second.
            try
            {
                RadiusLog.WriteEntry(Message, EventType);
                Utilities.WriteTraceLogError(Message);
            }
            catch
            {
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public void Load()
        {
            // Held outside the try so the catch block can close the file if deserialization fails;
            // when the file does not exist the method returns with nothing changed.
            FileStream fs = null;
            try
            {
                if (File.Exists(SettingsFilePath()))
                {
                    XmlSerializer xmls = new XmlSerializer(typeof(Settings));

                    // create an xmlreader
                    fs = new FileStream(SettingsFilePath(), FileMode.Open);
                    System.Xml.XmlTextReader xmlr = new
                        System.Xml.XmlTextReader(fs);
                    // With no resolver set, the reader does not fetch external entities or DTDs
                    // named in the file.
                    xmlr.XmlResolver = null;

                    Settings mySettings;

                    // Deserialization and the section swap happen under the same lock that Save
                    // takes, so a concurrent Save cannot serialize a half-replaced set of
                    // sections.
                    lock (instance)
                    {
                        // Take the settings
                        mySettings = (Settings)xmls.Deserialize(xmlr);
                        // The sections are copied one by one onto the existing singleton rather
                        // than replacing it, so references already held to Settings.Instance stay
                        // valid, though references held to an old section object do not see the
                        // new values.
                        Settings.Instance.Protocol = mySettings.Protocol;
                        Settings.Instance.Notifications = mySettings.Notifications;
                        Settings.Instance.Radius = mySettings.Radius;
                        Settings.Instance.Log = mySettings.Log;
                        Settings.Instance.Service = mySettings.Service;
                        Settings.Instance.VoIP = mySettings.VoIP;
                        Settings.Instance.MPPE = mySettings.MPPE;
                        // Setting this on a successful read is what makes the static constructor
                        // skip its initial Save.
                        DebugMode = true;

                        Settings.Instance.Network = mySettings.Network;
                    }

                    // close the reader
                    xmlr.Close();

                    // close file
                    fs.Close();
                    fs.Dispose();

                    xmls = null;
                }
            }
            catch (Exception ex)
            {
                // A failed load is logged and recorded in LoadException, and the sections keep the
                // values they had before; a failure part-way through the copy can leave some
                // sections replaced.
                Settings.Instance.LogMessage("Load settings." + Environment.NewLine + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                Settings.Instance.LoadException = ex;
                if (fs != null) fs.Close();
            }

        }

        /// <summary>
        /// 
        /// </summary>
        public void Save()
        {
            Save(SettingsFilePath());
        }

        /// <summary>
        /// 
        /// </summary>
        public void Save(String SettingFilePath)
        {
            // Declared outside the try so the catch block can close a writer that was opened
            // before serialization failed.
            StreamWriter writer = null;
            try
            {
                XmlSerializer xmlS = new XmlSerializer(typeof(Settings));


                // The file is opened and written inside the lock, so Load cannot deserialize while
                // this write is in progress.
                lock (instance)
                {
                    // rewrite the file
                    writer = new StreamWriter(SettingFilePath);

                    xmlS.Serialize(writer, Settings.Instance);
                    writer.Close();
                    writer.Dispose();
                }

                xmlS = null;
                // Reached only when the write succeeded; after a successful save DebugMode is
                // true.
                DebugMode = true;
            }
            catch (Exception ex)
            {
                // Save failures go into the same LoadException field as load failures.
                Settings.Instance.LogMessage("Save settings." + Environment.NewLine + Utilities.GetAllErrorMessages(ex), EventLogEntryType.Error);
                Settings.Instance.LoadException = ex;
                if (writer != null) writer.Close();
            }
        }

        #endregion

        /// <summary>
        /// Starts false, and Load and Save set it to true after they succeed; it chooses the event
        /// log name and source, and whether the static constructor saves.
        /// </summary>
        [XmlIgnore]
        private bool DebugMode = false;

        /// <summary>
        /// Reading Counters here builds the counter set if it was never used, which resets the
        /// counters before their instances are removed.
        /// </summary>
        public void Dispose()
        {
            Counters.Total.RemoveInstance();
            Counters.Authentication.RemoveInstance();
            Counters.PerSecond.RemoveInstance();
            Counters.Accounting.RemoveInstance();
            Counters.Accepted.RemoveInstance();
            Counters.Rejected.RemoveInstance();
        }
    }
}
