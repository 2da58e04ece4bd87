/*
 * Appends trace output to a text file named after the listener, in a Logs folder under the
 * application's base directory. The folder is created if it does not exist, and the listener can
 * close and delete its file.
 */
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
        private static readonly string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");
        private readonly string fileName;

        public FileTraceListener(string name) : base(OpenFile(name), name)
        {
            fileName = Path.Combine(folder, name + ".log");
        }

        public string LogFolder
        {
            get { return folder; }
        }

        private static StreamWriter OpenFile(string name)
        {
            Directory.CreateDirectory(folder);
            // The second argument true makes the writer append, so a restart continues the
            // existing file instead of overwriting it.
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
