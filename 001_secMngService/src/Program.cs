/*
 * Starts the process as a Windows service that hosts a single clsService instance.
 */
using System.ServiceProcess;

namespace secMngService
{
    static class Program
    {
        static void Main()
        {
            ServiceBase[] ServicesToRun;
            ServicesToRun = new ServiceBase[] { new clsService() };
            ServiceBase.Run(ServicesToRun);

        }
    }
}
