/*
 * Runs the process as a Windows service whose only service is a clsMain instance.
 */
using System.ServiceProcess;

namespace GalaxyService
{
    static class Program
    {
        static void Main()
        {
            ServiceBase[] ServicesToRun;
            ServicesToRun = new ServiceBase[]
            {
                new clsMain()
            };
            ServiceBase.Run(ServicesToRun);
        }
    }
}
