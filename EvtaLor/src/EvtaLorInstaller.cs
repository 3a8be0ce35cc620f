using System.Configuration.Install;

namespace EvtaLor
{
    /// <summary>
    /// Provides silent install/uninstall of the service through a
    /// <see cref="System.Configuration.Install.TransactedInstaller"/> that holds the service installers.
    /// </summary>
    public class EvtaLorInstaller : System.Configuration.Install.Installer
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The instance constructor is unused by the static install helpers, which build their own
        /// installers.
        /// </summary>
        public EvtaLorInstaller()
        {
            InitializeComponent();
        }

        public static void InstallService(string serviceName, string serviceDescription)
        {
            Installer installer = CreateInstaller(serviceName, serviceDescription);
            // A null saved state is passed, so the transacted installer starts with no prior
            // state.
            installer.Install(null);
        }

        public static void UninstallService(string serviceName, string serviceDescription)
        {
            Installer installer = CreateInstaller(serviceName, serviceDescription);
            installer.Uninstall(null);
        }

        private static System.Configuration.Install.Installer CreateInstaller(string serviceName, string serviceDescription)
        {
            // Wrapping both installers in one transaction rolls back the service registration if
            // either part fails.
            var transacted = new System.Configuration.Install.TransactedInstaller();

            transacted.Installers.Add(new System.ServiceProcess.ServiceInstaller
            {
                ServiceName = serviceName,
                DisplayName = serviceName,
                Description = serviceDescription,
                // Automatic (Delayed Start) instead of plain Automatic.
                StartType = System.ServiceProcess.ServiceStartMode.Automatic,
                DelayedAutoStart = true
            });

            transacted.Installers.Add(new System.ServiceProcess.ServiceProcessInstaller
            {
                Account = System.ServiceProcess.ServiceAccount.LocalSystem
            });

            // The install log is named after the service, for example "EvtaLor.install.log".
            var context = new System.Configuration.Install.InstallContext(serviceName + ".install.log", null);
            // Point the service's ImagePath at this executable.
            context.Parameters["assemblypath"] = System.Reflection.Assembly.GetExecutingAssembly().Location;
            transacted.Context = context;

            return transacted;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

        #endregion
    }
}
