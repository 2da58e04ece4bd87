using System;
using System.Diagnostics;
using System.IO;

namespace Melretro.RADIUS
{
    /// <summary>
    /// Writes the trace into Logs\&lt;name&gt;.log under the service's folder.
    /// </summary>
    public class FileTraceListener : TextWriterTraceListener
    {
        private readonly string fileName;

        public FileTraceListener(string name) : base(OpenFile(name), name)
        {
            fileName = Path.Combine(LogFolder, name + ".log");
        }

        public string LogFolder
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs"); }
        }

        private static StreamWriter OpenFile(string name)
        {
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");
            Directory.CreateDirectory(folder);
            return new StreamWriter(Path.Combine(folder, name + ".log"), true);
        }

        /// <summary>
        /// Closes the file and deletes it.
        /// </summary>
        public void DeleteCurrentFile()
        {
            Close();
            File.Delete(fileName);
        }
    }
}
