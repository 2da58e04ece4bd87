using System;
using System.Windows.Forms;

namespace CallaVel
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            // Must precede creating any window; afterwards it throws InvalidOperationException.
            Application.SetCompatibleTextRenderingDefault(false);

            // Runs before MainForm is constructed.
            AppInitializer.Initialize();

            Application.Run(new MainForm());
        }
    }
}
