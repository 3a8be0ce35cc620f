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
    /// PowerShell host for when the Archive module has no resource file for the current UI culture.
    /// It reports a UI culture that does have one.
    /// </summary>
    class CustomPSHost : PSHost
    {
        private const string _archiveModuleFolderPath = @"%windir%\System32\WindowsPowerShell\v1.0\Modules\Microsoft.PowerShell.Archive";
        private const string _archiveResourceFilename = "ArchiveResources.psd1";

        private readonly CultureInfo _currentCulture = CultureInfo.CurrentCulture;
        private readonly CultureInfo _currentUICulture = CultureInfo.CurrentUICulture;

        public CustomPSHost()
        {
            // Only the UI culture is replaced. CurrentCulture stays the process culture.
            _currentUICulture = new CultureInfo(GetAvailableArchiveResourcesCultureName());
        }

        /// <summary>
        /// Returns the name of the first enumerated subfolder that holds ArchiveResources.psd1. If
        /// none has one it throws, and the constructor fails with it.
        /// </summary>
        private string GetAvailableArchiveResourcesCultureName()
        {
            var archiveModuleFolderInfo = new DirectoryInfo(
                System.Environment.ExpandEnvironmentVariables(_archiveModuleFolderPath));

            foreach (var localizedFolderInfo in archiveModuleFolderInfo.GetDirectories("*", SearchOption.TopDirectoryOnly))
            {
                if (localizedFolderInfo.Exists)
                {
                    var resourcesFileInfo =
                        localizedFolderInfo.GetFiles(_archiveResourceFilename, SearchOption.TopDirectoryOnly);

                    if (resourcesFileInfo.Any())
                    {
                        return localizedFolderInfo.Name;
                    }
                }
            }

            throw new InvalidOperationException("No resources file found to create the CustomPSHost.");
        }

        /// <summary>
        /// True when no resource file exists for the current UI culture name. For example, "de-DE"
        /// needs de-DE\ArchiveResources.psd1 under the module folder.
        /// </summary>
        public static bool ShouldUseCustomHost()
        {
            var archiveModuleFolderPath = System.Environment.ExpandEnvironmentVariables(_archiveModuleFolderPath);
            var currentUiCulture = CultureInfo.CurrentUICulture;
            var expectedResourcesFileInfo = new FileInfo(
                Path.Combine(archiveModuleFolderPath, currentUiCulture.Name, _archiveResourceFilename));

            return !expectedResourcesFileInfo.Exists;
        }

        /// <summary>
        /// A new Guid is returned on every read, so the id is never stable.
        /// </summary>
        public override Guid InstanceId => Guid.NewGuid();

        public override string Name => nameof(CustomPSHost);

        public override Version Version => new Version(1, 0);

        /// <summary>
        /// A new UI object is returned on each read. It holds no state.
        /// </summary>
        public override PSHostUserInterface UI => new CustomPSHostUI();

        public override CultureInfo CurrentCulture => _currentCulture;

        public override CultureInfo CurrentUICulture => _currentUICulture;

        public override void EnterNestedPrompt()
        {
            // Do nothing
        }

        public override void ExitNestedPrompt()
        {
            // Do nothing
        }

        public override void NotifyBeginApplication()
        {
            // Do nothing
        }

        public override void NotifyEndApplication()
        {
            // Do nothing
        }

        /// <summary>
        /// Ignored, so an exit request from a script does not end this process.
        /// </summary>
        public override void SetShouldExit(int exitCode)
        {
            // Do nothing
        }
    }

    class CustomPSHostUI : PSHostUserInterface
    {
        /// <summary>
        /// No raw console UI is offered. Callers must handle a null RawUI.
        /// </summary>
        public override PSHostRawUserInterface RawUI => null;

        /// <summary>
        /// Reads return empty input, so a script asking for input continues instead of blocking.
        /// </summary>
        public override string ReadLine()
        {
            return string.Empty;
        }

        public override SecureString ReadLineAsSecureString()
        {
            return new SecureString();
        }

        public override void Write(string value)
        {
            System.Console.Write(value);
        }

        /// <summary>
        /// Colors are ignored.
        /// </summary>
        public override void Write(System.ConsoleColor foregroundColor, System.ConsoleColor backgroundColor, string value)
        {
            System.Console.Write(value);
        }

        public override void WriteLine(string value)
        {
            System.Console.WriteLine(value);
        }

        public override void WriteErrorLine(string value)
        {
            System.Console.Error.WriteLine(value);
        }

        public override void WriteDebugLine(string message)
        {
            System.Console.WriteLine("DEBUG: " + message);
        }

        /// <summary>
        /// Progress records are dropped.
        /// </summary>
        public override void WriteProgress(long sourceId, ProgressRecord record)
        {
            // Do nothing
        }

        public override void WriteVerboseLine(string message)
        {
            System.Console.WriteLine("VERBOSE: " + message);
        }

        public override void WriteWarningLine(string message)
        {
            System.Console.WriteLine("WARNING: " + message);
        }

        /// <summary>
        /// Interactive prompts throw NotSupportedException, so a script that needs them fails
        /// instead of waiting.
        /// </summary>
        public override Dictionary<string, PSObject> Prompt(string caption, string message, Collection<FieldDescription> descriptions)
        {
            throw new System.NotSupportedException();
        }

        public override PSCredential PromptForCredential(string caption, string message, string userName, string targetName)
        {
            throw new System.NotSupportedException();
        }

        public override PSCredential PromptForCredential(string caption, string message, string userName, string targetName,
            PSCredentialTypes allowedCredentialTypes, PSCredentialUIOptions options)
        {
            throw new System.NotSupportedException();
        }

        public override int PromptForChoice(string caption, string message, Collection<ChoiceDescription> choices, int defaultChoice)
        {
            throw new System.NotSupportedException();
        }
    }
}
