using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Host;
using System.Security;

namespace BeldaVia.Services.Implementations.PowerShell
{
    /// <summary>
    /// PSHost implementation to suppress buffered output in headless environments.
    /// Uses the UI culture to resolve the PowerShell resources culture used for expanding errors.
    /// </summary>
    internal class CustomPSHost : PSHost
    {
        private const string _archiveModuleFolderPath = @"%windir%\System32\WindowsPowerShell\v1.0\Modules\Microsoft.PowerShell.Archive";
        private const string _archiveResourceFilename = "ArchiveResources.psd1";
        private readonly CultureInfo _currentCulture = System.Globalization.CultureInfo.CurrentCulture;
        private readonly CultureInfo _currentUICulture = System.Globalization.CultureInfo.CurrentUICulture;



        public CustomPSHost()
        {
            _currentUICulture = new CultureInfo(GetAvailableArchiveResourcesCultureName());
        }

        /// <summary>
        /// Find and return the culture name of the supported resources for Archive Resources when the desired one is missing.
        /// </summary>
        /// <returns>The culture name of the supported resources.</returns>
        /// <exception cref="InvalidOperationException">No resources file found.</exception>
        private string GetAvailableArchiveResourcesCultureName()
        {
            DirectoryInfo moduleRoot = new DirectoryInfo(Environment.ExpandEnvironmentVariables(_archiveModuleFolderPath));
            foreach (DirectoryInfo dir in moduleRoot.GetDirectories("*", SearchOption.TopDirectoryOnly))
            {
                if (dir.Exists && dir.GetFiles(_archiveResourceFilename, SearchOption.TopDirectoryOnly).Any())
                {
                    return dir.Name;
                }
            }
            throw new InvalidOperationException("No resources file found to create the CustomPSHost.");
        }

        /// <summary>
        /// Checks the availability of the desired culture of the PowerShell resources and return true when no resources were found.
        /// The Archive resources are checked because some Windows 10 versions report an error of missing resource file.
        /// This should be used to decide when to use the custom host instead of the default one.
        /// </summary>
        /// <returns><para>True when the file for the desired UI culture is missing.</para><para>False when the file exists.</para></returns>
        public static bool ShouldUseCustomHost()
        {
            string moduleRoot = Environment.ExpandEnvironmentVariables(_archiveModuleFolderPath);
            CultureInfo currentCulture = CultureInfo.CurrentUICulture;
            var archiveResourceFile = new FileInfo(Path.Combine(moduleRoot, currentCulture.Name, _archiveResourceFilename));

            return !archiveResourceFile.Exists;
        }

        public override System.Guid InstanceId
        { get { return System.Guid.NewGuid(); } }

        public override string Name
        { get { return "CustomPSHost"; } }

        public override Version Version
        { get { return new Version(1, 0); } }

        public override System.Management.Automation.Host.PSHostUserInterface UI
        { get { return new CustomPSHostUI(); } }

        public override CultureInfo CurrentCulture
        { get { return _currentCulture; } }

        public override CultureInfo CurrentUICulture
        { get { return _currentUICulture; } }

        public override void EnterNestedPrompt()
        { }

        public override void ExitNestedPrompt()
        { }

        public override void NotifyBeginApplication()
        {  }

        public override void NotifyEndApplication()
        { }

        public override void SetShouldExit(int exitCode)
        { }
    }

    /// <summary>
    /// Placholder class implementation of the PSHostUserInterface class to use with the CustomPSHost class.
    /// </summary>
    internal class CustomPSHostUI : PSHostUserInterface
    {
        public override string ReadLine()
        {
            return String.Empty;
        }

        public override SecureString ReadLineAsSecureString()
        {
            return new SecureString();
        }

        public override void Write(string value)
        {
            Console.Write(value);
        }

        public override void Write(ConsoleColor foregroundColor, ConsoleColor backgroundColor, string value)
        {
            Console.Write(value);
        }

        public override void WriteLine(string value)
        {
            Console.WriteLine(value);
        }

        public override void WriteErrorLine(string value)
        {
            Console.Error.WriteLine(value);
        }

        public override void WriteDebugLine(string message)
        {
            Console.WriteLine("DEBUG: " + message);
        }

        public override void WriteProgress(long sourceId, ProgressRecord record)
        {  }

        public override void WriteVerboseLine(string message)
        {
            Console.WriteLine("VERBOSE: " + message);
        }

        public override void WriteWarningLine(string message)
        {
            Console.WriteLine("WARNING: " + message);
        }

        public override Dictionary<string, PSObject> Prompt(string caption, string message, Collection<FieldDescription> descriptions)
        {
            throw new NotSupportedException();
        }

        public override PSCredential PromptForCredential(string caption, string message, string userName, string targetName)
        {
            throw new NotSupportedException();
        }

        public override PSCredential PromptForCredential(string caption, string message, string userName, string targetName, PSCredentialTypes allowedCredentialTypes, PSCredentialUIOptions options)
        {
            throw new NotSupportedException();
        }

        public override int PromptForChoice(string caption, string message, Collection<ChoiceDescription> choices, int defaultChoice)
        {
            throw new NotSupportedException();
        }

        public override PSHostRawUserInterface RawUI
        {
            get { return null;  }
        }
    }
}
