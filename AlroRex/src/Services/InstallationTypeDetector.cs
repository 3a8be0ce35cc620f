/*
 * Finds out which parts of the product are on this machine, a Windows service and a settings UI,
 * and turns the result into an installer property assignment. Detect probes the service by name
 * and looks for the UI executable in the folder given by a "PATH" value from the current-user
 * registry; GetMsiInstallTypeProperty then maps the detected type to its property string. Both
 * probes return false on any exception.
 */
using TallaLin.Interfaces;
using PelbeFen;
using static PelbeFen.Enums;
using System.ServiceProcess;

namespace AlroRex.Services
{
    public static class InstallationTypeDetector
    {
        private const string ServiceName = "EvtaLor";
        private const string UiExecutable = "RallaTix-Settings.exe";

        /// <summary>
        /// Detects the current installation type by checking for service and UI presence.
        /// </summary>
        /// <param name="registry">Registry dependency for UI detection.</param>
        /// <returns>The detected installation type.</returns>
        public static InstallationType Detect(IRegistry registry)
        {
            bool serviceInstalled = IsServiceInstalled();
            bool uiInstalled = IsUiInstalled(registry);

            if (serviceInstalled && uiInstalled)
            {
                return InstallationType.ServiceAndUi;
            }

            if (serviceInstalled)
            {
                return InstallationType.ServiceOnly;
            }

            // This branch is also taken when neither part is found, so a machine with nothing
            // installed is reported as UiOnly.
            return InstallationType.UiOnly;
        }

        /// <summary>
        /// Gets the MSI property value for the specified installation type.
        /// </summary>
        /// <param name="installationType">The target installation type.</param>
        /// <returns>The MSI property assignment string.</returns>
        public static string GetMsiInstallTypeProperty(InstallationType installationType)
        {
            switch (installationType)
            {
                case InstallationType.ServiceOnly:
                    return "INSTALLMODERADIOBUTTONGROUP_PROP=\"SERVICEONLY\"";
                case InstallationType.UiOnly:
                    return "INSTALLMODERADIOBUTTONGROUP_PROP=\"UIONLY\"";
                case InstallationType.ServiceAndUi:
                    return "INSTALLMODERADIOBUTTONGROUP_PROP=\"SERVICEANDUI\"";
                default:
                    // Any unlisted enum value gets the same assignment as ServiceAndUi.
                    return "INSTALLMODERADIOBUTTONGROUP_PROP=\"SERVICEANDUI\"";
            }
        }

        private static bool IsServiceInstalled()
        {
            try
            {
                using (ServiceController serviceController = new ServiceController(ServiceName))
                {
                    // Reading Status makes the controller query the service, which throws for an
                    // unknown name; the catch below turns that into false.
                    _ = serviceController.Status;
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }

        private static bool IsUiInstalled(IRegistry registry)
        {
            try
            {
                // A null registry gives null through the null-conditional call, and an empty or
                // missing value means the UI counts as not installed.
                string uiPath = registry?.GetRegistryValueOrDefault("PATH", null, RegistryBaseKey.CurrentUser);
                if (string.IsNullOrEmpty(uiPath))
                {
                    return false;
                }

                string uiExecutable = System.IO.Path.Combine(uiPath, UiExecutable);
                // The UI counts as installed only when the executable exists inside that folder.
                return System.IO.File.Exists(uiExecutable);
            }
            catch
            {
                return false;
            }
        }
    }
}
