/*
 * Carries out a self-updater action on a Windows service: stopping it, or stopping it and then
 * setting its start mode to Disabled. The string constructor parses an argument such as
 * Disable|Spooler into Operation and ServiceName, and Run dispatches on Operation. Stopping uses
 * ServiceController with a five-second wait; disabling calls the Win32_Service ChangeStartMode
 * method through WMI. Failures are logged rather than thrown.
 */
using System;
using System.Globalization;
using System.Management;
using System.ServiceProcess;

namespace BeldaVia
{
    public class ServiceAction : SelfUpdaterAction
    {
        public ServiceAction()
        {

        }

        /// <summary>
        /// The operation is chosen by case-insensitive prefix before any '|' is looked for, and the
        /// name is everything after the first '|': stop|a|b gives Shutdown with name a|b. A null
        /// argument fails at ToLower with NullReferenceException; an unknown prefix or a missing
        /// '|' throws ArgumentOutOfRangeException.
        /// </summary>
        public ServiceAction(string argument)
        {
            if (argument.ToLower().StartsWith("stop"))
            {
                Operation = ServiceOperation.Shutdown;
            }
            else if (argument.ToLower(CultureInfo.InvariantCulture).StartsWith("disable"))
            {
                Operation = ServiceOperation.Disable;
            }
            else
            {
                throw new ArgumentOutOfRangeException(paramName: nameof(argument), message: "Operation must be «Stop» or «Disable»");
            }

            if (argument.Contains("|"))
            {
                ServiceName = argument.Substring(argument.IndexOf("|") + 1);
            }
            else
            {
                throw new ArgumentOutOfRangeException(paramName: nameof(argument), message: "Operation and service name must separated by a '|' character");
            }
        }

        public enum ServiceOperation
        {
            Shutdown,
            Disable
        }

        /// <summary>
        /// Defaults to Shutdown, the enum's zero value, when the parameterless constructor is used.
        /// </summary>
        public ServiceOperation Operation { get; set; }

        public string ServiceName { get; set; } = string.Empty;

        /// <summary>
        /// Any Operation value outside the two members falls through the switch and does nothing.
        /// </summary>
        public override void Run()
        {
            switch (Operation)
            {
                case ServiceOperation.Shutdown:
                    StopService();
                    break;
                case ServiceOperation.Disable:
                    DisableService();
                    break;
            }
        }

        public void StopService()
        {
            ServiceController service = null;
            try
            {
                Logger.Write("Stopping service: " + ServiceName, Logger.Severity.Information);

                service = new ServiceController(ServiceName);
                service.Stop();
                // WaitForStatus throws a timeout exception after five seconds; Stop throws for a
                // missing or already stopped service; both are logged by the catch block.
                service.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(0, 0, 5));

                if (service.Status != ServiceControllerStatus.Stopped)
                {
                    Logger.Write("The service didn't stop in the allowed time", Logger.Severity.Warning);
                }
                else
                {
                    Logger.Write("The service is stopped", Logger.Severity.Information);
                }
            }
            catch (Exception ex)
            {
                Logger.Write("Error while stopping service: " + ex.Message, Logger.Severity.Errors);
            }
            finally
            {
                if (service != null)
                {
                    service.Close();
                }
            }
        }

        public void DisableService()
        {
            try
            {
                Logger.Write("Disabling service: " + ServiceName, Logger.Severity.Information);

                // StopService catches its own errors, so the start mode is still changed when the
                // service was already stopped or did not stop.
                StopService();

                // Backslashes and quotes are escaped for the WQL string literal; the name is matched
                // exactly, so '%' and '_' in it are not treated as wildcards.
                ManagementObjectSearcher serviceCollection = new ManagementObjectSearcher(String.Format("SELECT * FROM Win32_Service WHERE Name = '{0}'", (ServiceName ?? string.Empty).Replace("\\", "\\\\").Replace("'", "\\'")));
                // A name that matches no service leaves the loop empty and nothing further is
                // logged.
                foreach (ManagementObject service in serviceCollection.Get())
                {
                    var disableServiceParameters = service.GetMethodParameters("ChangeStartMode");
                    disableServiceParameters["startmode"] = "Disabled";

                    // ChangeStartMode reports success as 0; any other code is logged as a warning,
                    // not thrown.
                    ushort returnCode = Convert.ToUInt16(service.InvokeMethod("ChangeStartMode", disableServiceParameters, null).Properties["ReturnValue"].Value);
                    if (returnCode == 0)
                    {
                        Logger.Write("Successfully disabled '" + ServiceName + "'", Logger.Severity.Information);
                    }
                    else
                    {
                        Logger.Write(string.Format("Failed to disable '{0}'. PublishingResult code = {1}", ServiceName, returnCode), Logger.Severity.Warning);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write("Error while disabling service: " + ex.Message, Logger.Severity.Errors);
            }
        }
    }
}
