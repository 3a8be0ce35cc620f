using System.Runtime.Versioning;
using System.ServiceProcess;

namespace EvtaLor
{
    internal static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            // The host is built here even for interactive install and uninstall runs, where it is
            // never started.
            var services = new EvtaLorStarter();
            services.Run();
        }

    }
}
