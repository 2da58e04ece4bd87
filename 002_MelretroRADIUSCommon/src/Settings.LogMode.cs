/*
 * Gives the log settings a trace switch named "LogMode" and exposes its level as a property, so
 * serialization stores only the level.
 */
using System;
using System.Diagnostics;
using System.Xml.Serialization;

namespace Melretro.RADIUS.Common
{
    public sealed partial class Settings : IDisposable
    {
        [Serializable]
        public partial class MelretroTraceSwitch : TraceSwitch
        {
            public MelretroTraceSwitch() : base("LogMode", "Melretro RADIUS Server trace level")
            {
            }
        }

        public partial class LogSettings
        {
            // A switch does not serialize, so the file keeps only its level.
            [XmlIgnore]
            public MelretroTraceSwitch LogMode;

            /// <summary>
            /// Both accessors go through LogMode, so it must be assigned before Level is read or
            /// set, deserialization included.
            /// </summary>
            public TraceLevel Level
            {
                get { return LogMode.Level; }
                set { LogMode.Level = value; }
            }
        }
    }
}
