/*
 * Runs the process as a Windows service host, registering one RadiusServer instance with the
 * Service Control Manager.
 */
using System.ServiceProcess;
namespace ServiceLauncher
{
    static class Program
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static void Main() {
            ServiceBase[] ServicesToRun;
            ServicesToRun = new ServiceBase[] 
			{ 
				new Melretro.RADIUS.RadiusServer() 
			};
            // Blocks until every registered service stops, and is meant to be started by the
            // Service Control Manager rather than run interactively.
            ServiceBase.Run(ServicesToRun);
        }
    }
}
