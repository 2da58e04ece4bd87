using System;
using System.Diagnostics;

namespace Melretro.RADIUS.Common
{
    [Serializable]
    public sealed partial class Settings : IDisposable
    {
        [Serializable]
        public partial class MelretroTraceSwitch : TraceSwitch
        {
        }
    }
}
