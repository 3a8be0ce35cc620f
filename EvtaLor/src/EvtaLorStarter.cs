/*
 * Builds the generic host with the worker's service registrations, then either installs or
 * uninstalls the Windows service when run from a console, or hands a service instance wrapping
 * that host to the service runtime. The host is built in the constructor whether or not it is
 * later used, and Run chooses the mode from Environment.UserInteractive.
 */
#nullable enable

using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories;
using NorviNor;
using System;
using System.Linq;
using System.ServiceProcess;
using SelviNo;
using AlroRex.ConfigMgr;
using System.Diagnostics;

namespace EvtaLor
{
    public class EvtaLorStarter
    {
        private IHost _host;

        public EvtaLorStarter()
        {
            // Hooked before the host is built, so assembly loads triggered while registering
            // services go through the resolver.
            AppDomain.CurrentDomain.AssemblyResolve += AssemblyResolver.OnResolveAssembly;
            _host = Host.CreateDefaultBuilder()
                .ConfigureServices((hostContext, services) =>
                {
                    DependencyInjectionConfig.ConfigureWorkerServices(services);
                })
                .Build();
        }

        /// <summary>
        /// Handle console arguments for install/uninstall when running interactively;
        /// otherwise delegate execution to the services runtime.
        /// </summary>
        public void Run()
        {
            // Unhandled exceptions are written to the event log only when a source named after the
            // service exists; otherwise nothing is recorded.
            AppDomain.CurrentDomain.UnhandledException += (s, e) =>
            {
                if (EventLog.SourceExists(EvtaLor.SERVICE_NAME))
                {
                    EventLog.WriteEntry(EvtaLor.SERVICE_NAME, $"Fatal Exception : {Environment.NewLine}{e.ExceptionObject}", EventLogEntryType.Error);
                }
            };

            if (Environment.UserInteractive)
            {
                // Only the first argument after the executable path counts, compared in lowercase.
                // For example, /Install becomes /install and installs, while no argument yields an
                // empty string.
                switch (Environment.GetCommandLineArgs()
                                   .Skip(1)
                                   .FirstOrDefault()?.ToLower() ?? string.Empty)
                {
                    case "install" or "/i" or "/install" or "i":
                        Console.WriteLine("Installing {0}", EvtaLor.SERVICE_NAME);
                        EvtaLorInstaller.InstallService(EvtaLor.SERVICE_NAME, EvtaLor.SERVICE_DESCRIPTION);
                        break;

                    case "/u" or "uninstall" or "/uninstall" or "u":
                        Console.WriteLine("Uninstalling {0}", EvtaLor.SERVICE_NAME);
                        EvtaLorInstaller.UninstallService(EvtaLor.SERVICE_NAME, EvtaLor.SERVICE_DESCRIPTION);
                        break;

                    // An unknown or missing argument does nothing, so Run returns and the process
                    // exits without starting the host.
                    default:
                        break;
                }
            }
            else
            {
                var velverenService = new EvtaLor(_host);
                // Blocks until the service stops.
                ServiceBase.Run(velverenService);
            }
        }
    }
}
