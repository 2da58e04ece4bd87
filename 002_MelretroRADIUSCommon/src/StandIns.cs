// Stand-ins for the obfuscator's runtime: the hidden string tables and its start-up hooks.
// The string tables return a marker built from the index, never the hidden text.
namespace Localization
{
    public static class Strings
    {
        public static string vpGMu496b3(int index)
        {
            return "[" + index + "]";
        }

        public static string GetString(int index)
        {
            return "[" + index + "]";
        }
    }
}

namespace Bootstrap
{
    public static class Bootstrapper
    {
        public static void Warmup()
        {
        }
    }
}

namespace Counters
{
    public static class MetricsHelper
    {
        public static void Initialize()
        {
        }
    }
}

namespace Melretro.RADIUS.Common
{
    public partial class Licensing
    {
        internal static void EDtyLVdgU7vD2eH4Q97(object instance)
        {
        }
    }
}
