using System.IO;
using System.Reflection;

namespace Melretro.RADIUS
{
    public static class Radius
    {
        /// <summary>
        /// Version and build date of the service, logged at start.
        /// </summary>
        public static string VersionAndDate
        {
            get
            {
                Assembly assembly = Assembly.GetExecutingAssembly();
                return "Melretro RADIUS Server " + assembly.GetName().Version + " built " + File.GetLastWriteTime(assembly.Location).ToString("yyyy-MM-dd");
            }
        }
    }
}
