/*
 * Builds a display string for the operating system by querying WMI's Win32_OperatingSystem for
 * Caption and Version and joining the first result with a space. If there is no result or any
 * exception occurs, it returns "Unknown OS", logging the exception message.
 */
using System;
using System.Linq;
using System.Management;

namespace BeldaVia
{
    internal static class ScriptRunnerHelper
    {
        internal static string GetOSFriendlyName()
        {
            try
            {
                var mos = new ManagementObjectSearcher("SELECT Caption, Version FROM Win32_OperatingSystem");
                var result = mos.Get().OfType<ManagementObject>().Select(os =>
                  {
                      return string.Format("{0} {1}", os["Caption"], os["Version"]);
                  }).FirstOrDefault();
                return result ?? "Unknown OS";
            }
            catch (Exception ex)
            {
                Logger.Write("Unable to determine OS: " + ex.Message);
                return "Unknown OS";
            }
          }    
    }
}
