/*
 * Decides whether the WSUS administration assembly and the WSUS schema .xsd files exist on the
 * machine running this code, and builds the error and warning texts used when they don't. Check
 * first reads a registry switch that forces a simulated result in which every file is reported
 * missing. Otherwise it tests the assembly at one path under the Windows directory and the schema
 * files under each Program Files candidate, keeping the best-scoring directory. Missing files are
 * split into a blocking and a non-blocking list. Outcomes are logged only when the set of missing
 * files differs from the last check, tracked in lock-guarded signature fields.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AlroRex.Factories;
using TallaLin.Exceptions;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Services
{
    public sealed class WsusAdministrationToolsChecker : IWsusAdministrationToolsChecker
    {
        internal const string AdministrationAssemblyFileName = "Microsoft.UpdateServices.Administration.dll";
        /// <summary>
        /// GetAdministrationAssemblyPath joins this to the Windows directory; if that directory
        /// cannot be found, the path stays relative.
        /// </summary>
        internal const string AdministrationAssemblyGacRelativePath = @"Microsoft.NET\assembly\GAC_MSIL\Microsoft.UpdateServices.Administration\v4.0_4.0.0.0__31bf3856ad364e35\Microsoft.UpdateServices.Administration.dll";
        internal const string DebugSimulationRegistryValueName = "DebugSimulateMissingWsusTools";
        internal const string LegacyDebugSimulationRegistryValueName = "VELVEREN_DEBUG_SIMULATE_MISSING_WSUS_TOOLS";
        public const string MissingToolsMessage = "Required Windows Server Update Services (WSUS) administration files are missing from the RallaTix Publisher server. Install or repair the RSAT capability Rsat.WSUS.Tools~~~~0.0.1.0 on Windows client or the UpdateServices-RSAT feature on Windows Server, then restart the RallaTix Publishing Service.";
        public const string MissingToolsTitle = "WSUS Administration Tools Required";
        public const string ToolsAlwaysRequiredGuidance = "The WSUS administration tools are required on the Publisher server for every publishing target, including Intune only. Disabling the Updates or ConfigMgr Apps tabs does not remove this requirement. The WSUS server role itself is only needed when you publish software updates to WSUS or Configuration Manager.";
        public const string SchemaFolderRepairUrl = "https://rallatix.com/kb/could-not-find-part-path/";
        /// <summary>
        /// CreateMissingToolsMessage appends this only when blocking files are missing and the
        /// assembly is not among them.
        /// </summary>
        public const string MissingRequiredSchemaGuidance = "The WSUS administration assembly is present but required WSUS schema files are missing. Repairing the RSAT feature may not restore them. Restore the WSUS Schema folder by following " +
                                                            SchemaFolderRepairUrl + ".";

        public const string MissingSchemaWarningMessage = "Some non-blocking WSUS schema files were not found on the RallaTix Publisher server. Schema files can vary by operating system, so Publisher will continue. Review the missing files and, if needed, restore the WSUS Schema folder by following " +
                                                          SchemaFolderRepairUrl + ".";
        internal const string MissingRequiredFilesHeading = "Missing required files:";
        internal const string MissingNonBlockingFilesHeading = "Missing non-blocking files:";
        public const string MissingSchemaWarningTitle = "WSUS Schema Files Missing";
        /// <summary>
        /// Computed once, when the type is initialized.
        /// </summary>
        internal static readonly string DefaultAdministrationAssemblyPath = GetAdministrationAssemblyPath(GetWindowsDirectory());
        /// <summary>
        /// The 12 schema files checked under each installation directory; entries also listed in
        /// BlockingSchemaRelativePaths fail the check, and the rest only produce warnings.
        /// </summary>
        internal static readonly string[] SchemaRelativePaths =
        {
            @"Update Services\Schema\BaseApplicabilityRules.xsd",
            @"Update Services\Schema\BaseTypes.xsd",
            @"Update Services\Schema\CommandLineInstallation.xsd",
            @"Update Services\Schema\LogicalApplicabilityRules.xsd",
            @"Update Services\Schema\MsiApplicabilityRules.xsd",
            @"Update Services\Schema\MsiInstallation.xsd",
            @"Update Services\Schema\MspInstallation.xsd",
            @"Update Services\Schema\patch_applicability.xsd",
            @"Update Services\Schema\SoftwareDistributionPackage.xsd",
            @"Update Services\Schema\UpdateExeInstallation.xsd",
            @"Update Services\Schema\UpdateServicesPackage.xsd",
            @"Update Services\Schema\WindowsDriver.xsd"
        };
        /// <summary>
        /// A missing file from this list fails the check; the list is subtracted from
        /// SchemaRelativePaths to form the warning list.
        /// </summary>
        internal static readonly string[] BlockingSchemaRelativePaths =
        {
            @"Update Services\Schema\BaseApplicabilityRules.xsd",
            @"Update Services\Schema\SoftwareDistributionPackage.xsd"
        };
        /// <summary>
        /// Static initializers run in textual order, so this must stay below the two arrays it
        /// reads; placed above them it would see null and throw during type initialization. The
        /// result is the 10 remaining schema files, compared case-insensitively.
        /// </summary>
        internal static readonly string[] WarningRelativePaths = SchemaRelativePaths
            .Except(BlockingSchemaRelativePaths, StringComparer.OrdinalIgnoreCase)
            .ToArray();

        private readonly string _administrationAssemblyPath;
        /// <summary>
        /// Blank and duplicate entries are removed in the constructor, so when ProgramW6432 and
        /// ProgramFiles name the same folder, that folder is searched once.
        /// </summary>
        private readonly string[] _candidateInstallationDirectories;
        private readonly IFileSystemProvider _fileSystemProvider;
        private readonly VelverenLogger _logger;
        private readonly IRegistry _registry;
        private readonly string _serverName;
        /// <summary>
        /// Guards the two signature fields so that concurrent Check calls agree on whether an
        /// outcome is new.
        /// </summary>
        private readonly object _outcomeLogLock = new object();
        /// <summary>
        /// Semicolon-joined missing-file lists from the previous check, compared with the current
        /// lists to suppress repeated log entries.
        /// </summary>
        private string _lastLoggedBlockingSignature;
        private string _lastLoggedWarningSignature;

        /// <summary>
        /// Identifies the machine that runs this prerequisite check (the RallaTix Publisher server),
        /// because it can be a different computer than the one running the Publisher UI.
        /// </summary>
        public static string CreateServerScopeNotice(string serverName)
        {
            // An empty resolved name falls back to a generic label; file paths in later messages
            // refer to that machine.
            var resolvedServerName = ResolveServerName(serverName);
            var serverLabel = string.IsNullOrEmpty(resolvedServerName)
                ? "the RallaTix Publisher server"
                : "the RallaTix Publisher server '" + resolvedServerName + "'";

            return "This prerequisite is verified by the RallaTix Publishing Service on " + serverLabel +
                   ", not on the computer running the Publisher UI. Any file paths listed here are locations on that server.";
        }

        /// <summary>
        /// An explicit name wins after trimming; otherwise the local machine name is used, or an
        /// empty string if Environment.MachineName cannot be read.
        /// </summary>
        internal static string ResolveServerName(string serverName)
        {
            if (!string.IsNullOrWhiteSpace(serverName))
            {
                return serverName.Trim();
            }

            try
            {
                return Environment.MachineName ?? string.Empty;
            }
            catch (InvalidOperationException)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Uses the real file system, the Program Files candidates from the environment and no
        /// explicit server name, so the local machine name is reported.
        /// </summary>
        public WsusAdministrationToolsChecker(
            IRegistry registry,
            ILoggerFactory loggerFactory = null) : this(
            new FileSystemProvider(),
            GetProgramFilesDirectories(),
            registry,
            loggerFactory)
        {
        }

        /// <summary>
        /// Lets the file system, search directories, server name and assembly path be supplied. A
        /// null or blank administrationAssemblyPath falls back to the default under the Windows
        /// directory, and a null loggerFactory turns off all logging.
        /// </summary>
        internal WsusAdministrationToolsChecker(
            IFileSystemProvider fileSystemProvider,
            IEnumerable<string> programFilesDirectories,
            IRegistry registry,
            ILoggerFactory loggerFactory = null,
            string serverName = null,
            string administrationAssemblyPath = null)
        {
            _fileSystemProvider = fileSystemProvider ?? throw new ArgumentNullException(nameof(fileSystemProvider));
            _administrationAssemblyPath = string.IsNullOrWhiteSpace(administrationAssemblyPath)
                ? DefaultAdministrationAssemblyPath
                : administrationAssemblyPath;
            _candidateInstallationDirectories = (programFilesDirectories ?? throw new ArgumentNullException(nameof(programFilesDirectories)))
                .Where(path => !string.IsNullOrWhiteSpace(path))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToArray();
            _registry = registry ?? throw new ArgumentNullException(nameof(registry));
            _logger = loggerFactory?.CreateInstance(nameof(WsusAdministrationToolsChecker));
            _serverName = ResolveServerName(serverName);
        }

        /// <summary>
        /// Runs the full Check, including its logging, and keeps only the pass/fail flag.
        /// </summary>
        public bool AreInstalled() => Check().IsInstalled;

        public WsusAdministrationToolsCheckResult Check()
        {
            // When simulation is on it replaces the real file check entirely, and no file is
            // touched.
            var simulationValue = ReadDebugSimulationRegistryValue(out var simulationValueName);
            var simulationRequested = IsDebugSimulationRequested(simulationValue);
            // In simulation the assembly path and both schema lists are all reported missing,
            // rooted at the first candidate directory, or left relative when there is none.
            var result = simulationRequested
                                ? new WsusAdministrationToolsCheckResult(
                        new[] { _administrationAssemblyPath }.Concat(GetPaths(_candidateInstallationDirectories.FirstOrDefault(), BlockingSchemaRelativePaths)),
                        GetPaths(_candidateInstallationDirectories.FirstOrDefault(), WarningRelativePaths),
                        _serverName)
                : GetInstalledFilesResult();

            // Written on every call when a logger exists, unlike the deduplicated outcome entries
            // below.
            _logger?.LogDebug(
                "WSUS administration tools prerequisite check ran on the Publisher server '" + _serverName +
                "' (not on the computer running the Publisher UI): " + simulationValueName + "='" +
                (string.IsNullOrEmpty(simulationValue) ? "<missing>" : simulationValue) + "', " +
                "processArchitecture=" + (Environment.Is64BitProcess ? "64-bit" : "32-bit") + ", " +
                $"simulationRequested={simulationRequested}, " +
                $"missingBlockingFileCount={result.MissingBlockingFiles.Count}, " +
                $"missingWarningFileCount={result.MissingWarningFiles.Count}.");

            LogCheckOutcome(result);

            return result;
        }

        /// <summary>
        /// Writes an error only when the check fails with a different set of missing files than
        /// last time, and a warning only when it passes with a different set of missing
        /// non-blocking files. Example: a failure missing A;B logs an error, a repeat with A;B
        /// stays silent, and a pass missing C logs a warning. A failing result resets the warning
        /// signature to null, so the same warning is logged again after recovery.
        /// </summary>
        private void LogCheckOutcome(WsusAdministrationToolsCheckResult result)
        {
            if (_logger == null)
            {
                return;
            }

            var missingSignature = string.Join(";", result.MissingFiles);
            var missingWarningSignature = string.Join(";", result.MissingWarningFiles);

            bool logBlockingFailure;
            bool logWarning;
            lock (_outcomeLogLock)
            {
                logBlockingFailure = !result.IsInstalled &&
                                     !string.Equals(_lastLoggedBlockingSignature, missingSignature, StringComparison.Ordinal);
                logWarning = result.IsInstalled &&
                             result.HasWarnings &&
                             !string.Equals(_lastLoggedWarningSignature, missingWarningSignature, StringComparison.Ordinal);
                // Both signatures are updated on every call that reaches here, whether or not
                // anything was logged.
                _lastLoggedBlockingSignature = missingSignature;
                _lastLoggedWarningSignature = result.IsInstalled ? missingWarningSignature : null;
            }

            if (logBlockingFailure)
            {
                _logger.LogError(result.ErrorMessage);
            }
            else if (logWarning)
            {
                _logger.LogWarning(result.WarningMessage);
            }
        }

        /// <summary>
        /// Only the exact string "1" turns simulation on; "true", " 1" or the empty string returned
        /// after a failed registry read do not.
        /// </summary>
        internal static bool IsDebugSimulationRequested(string value)
        {
            return string.Equals(value, "1", StringComparison.Ordinal);
        }

        internal static string CreateMissingToolsMessage(IEnumerable<string> missingFiles, string serverName = null) =>
            CreateMissingToolsMessage(missingFiles, Enumerable.Empty<string>(), serverName);

        /// <summary>
        /// Null lists count as empty. The non-blocking list is appended only when it has entries.
        /// </summary>
        internal static string CreateMissingToolsMessage(IEnumerable<string> missingBlockingFiles, IEnumerable<string> missingWarningFiles, string serverName = null)
        {
            var blockingFiles = (missingBlockingFiles ?? Enumerable.Empty<string>()).ToArray();
            var warningFiles = (missingWarningFiles ?? Enumerable.Empty<string>()).ToArray();
            var message = CreateMissingFilesMessage(MissingToolsMessage, MissingRequiredFilesHeading, blockingFiles, serverName);

            if (warningFiles.Length > 0)
            {
                message += Environment.NewLine + Environment.NewLine +
                           CreateMissingFilesList(MissingNonBlockingFilesHeading, warningFiles);
            }

            // Matched by file-name suffix so that both the rooted default path and the relative
            // fallback path are recognized.
            var hasMissingAssembly = blockingFiles.Any(path => path.EndsWith(AdministrationAssemblyFileName, StringComparison.OrdinalIgnoreCase));

            // Example: missing only ...\BaseApplicabilityRules.xsd adds the schema guidance, while
            // missing the assembly path and that .xsd does not.
            if (blockingFiles.Length > 0 && !hasMissingAssembly)
            {
                message += Environment.NewLine + Environment.NewLine + MissingRequiredSchemaGuidance;
            }

            return message;
        }

        public static string CreateMissingToolsUserMessage(string serverName = null) =>
            MissingToolsMessage + Environment.NewLine + Environment.NewLine +
            CreateServerScopeNotice(serverName) + Environment.NewLine + Environment.NewLine +
            ToolsAlwaysRequiredGuidance;

        /// <summary>
        /// Falls back to the generic text when there is no result or its error message is blank;
        /// otherwise it uses the result's own error message followed by the always-required
        /// guidance.
        /// </summary>
        public static string CreateMissingToolsUserMessage(WsusAdministrationToolsCheckResult result)
        {
            if (result == null || string.IsNullOrWhiteSpace(result.ErrorMessage))
            {
                return CreateMissingToolsUserMessage(result?.ServerName);
            }

            return result.ErrorMessage + Environment.NewLine + Environment.NewLine + ToolsAlwaysRequiredGuidance;
        }

        /// <summary>
        /// A null result gives a count of 0 and an empty list.
        /// </summary>
        public static string CreateBlockingFailureLogSummary(WsusAdministrationToolsCheckResult result)
        {
            var missingFiles = result?.MissingBlockingFiles ?? Array.Empty<string>();

            return "Required WSUS administration files are missing (" + missingFiles.Count + "): " +
                   string.Join("; ", missingFiles) + ". " +
                   "See the WsusAdministrationToolsChecker error entry for remediation.";
        }

        internal static string CreateMissingSchemaWarningMessage(IEnumerable<string> missingFiles, string serverName = null) =>
            CreateMissingFilesMessage(MissingSchemaWarningMessage, MissingNonBlockingFilesHeading, missingFiles, serverName);

        private static string CreateMissingFilesMessage(string message, string missingFilesHeading, IEnumerable<string> missingFiles, string serverName) =>
            message + Environment.NewLine + Environment.NewLine +
            CreateServerScopeNotice(serverName) + Environment.NewLine + Environment.NewLine +
            CreateMissingFilesList(missingFilesHeading, missingFiles);

        /// <summary>
        /// Each path becomes a "- " line under the heading; an empty list leaves the heading alone.
        /// </summary>
        private static string CreateMissingFilesList(string heading, IEnumerable<string> missingFiles) =>
            heading + Environment.NewLine +
            string.Join(Environment.NewLine, missingFiles.Select(path => "- " + path));

        /// <summary>
        /// ProgramW6432 names the native Program Files folder even in a 32-bit process, where
        /// ProgramFiles gives the x86 folder; it is unset on 32-bit Windows. Null and repeated
        /// values are filtered by the constructor.
        /// </summary>
        private static IEnumerable<string> GetProgramFilesDirectories()
        {
            yield return Environment.GetEnvironmentVariable("ProgramW6432");
            yield return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
            yield return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86);
        }

        internal static string GetAdministrationAssemblyPath(string windowsDirectory)
        {
            return string.IsNullOrWhiteSpace(windowsDirectory)
                ? AdministrationAssemblyGacRelativePath
                : Path.Combine(windowsDirectory, AdministrationAssemblyGacRelativePath);
        }

        /// <summary>
        /// Falls back to the SystemRoot environment variable only when the special-folder lookup
        /// returns blank.
        /// </summary>
        private static string GetWindowsDirectory()
        {
            var windowsDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Windows);

            return string.IsNullOrWhiteSpace(windowsDirectory)
                ? Environment.GetEnvironmentVariable("SystemRoot")
                : windowsDirectory;
        }

        /// <summary>
        /// The assembly is checked at its single fixed path, and the schemas in every candidate
        /// directory. The chosen directory has the fewest missing blocking files, then the fewest
        /// missing warning files. OrderBy is stable, so ties keep candidate order. Example:
        /// directory A missing 1 blocking and 0 warning files, and B missing 0 blocking and 4
        /// warning files, gives B.
        /// </summary>
        private WsusAdministrationToolsCheckResult GetInstalledFilesResult()
        {
            var missingAssemblyFiles = _fileSystemProvider.FileExists(_administrationAssemblyPath)
                ? Array.Empty<string>()
                : new[] { _administrationAssemblyPath };
            // With no candidate directories the fallback treats every schema file as missing,
            // listed by its relative path.
            var missingSchemaFiles = _candidateInstallationDirectories
                .Select(GetMissingSchemaFiles)
                .OrderBy(result => result.MissingBlockingFiles.Count)
                .ThenBy(result => result.MissingWarningFiles.Count)
                .FirstOrDefault() ?? new WsusAdministrationToolsCheckResult(
                    BlockingSchemaRelativePaths,
                    WarningRelativePaths,
                    _serverName);

            // The missing assembly, if any, comes first in the blocking list, ahead of the chosen
            // directory's missing schema files.
            return new WsusAdministrationToolsCheckResult(
                missingAssemblyFiles.Concat(missingSchemaFiles.MissingBlockingFiles),
                missingSchemaFiles.MissingWarningFiles,
                _serverName);
        }

        /// <summary>
        /// Scores one candidate directory by which blocking and warning schema files are absent
        /// under it.
        /// </summary>
        private WsusAdministrationToolsCheckResult GetMissingSchemaFiles(string installationDirectory)
        {
            return new WsusAdministrationToolsCheckResult(
                GetPaths(installationDirectory, BlockingSchemaRelativePaths).Where(path => !_fileSystemProvider.FileExists(path)),
                GetPaths(installationDirectory, WarningRelativePaths).Where(path => !_fileSystemProvider.FileExists(path)),
                _serverName);
        }

        /// <summary>
        /// A blank directory returns the relative paths unchanged instead of joining them to an
        /// empty root.
        /// </summary>
        private static IEnumerable<string> GetPaths(string installationDirectory, IEnumerable<string> relativePaths)
        {
            if (string.IsNullOrWhiteSpace(installationDirectory))
            {
                return relativePaths;
            }

            return relativePaths.Select(relativePath => Path.Combine(installationDirectory, relativePath));
        }

        /// <summary>
        /// The current value name is read first; the legacy name is consulted only when the current
        /// one is not "1", and is reported only if it is "1". Otherwise the current name and its
        /// value, possibly empty, are returned, so the debug log names the current setting.
        /// </summary>
        private string ReadDebugSimulationRegistryValue(out string valueName)
        {
            valueName = DebugSimulationRegistryValueName;
            var value = ReadRegistryValue(DebugSimulationRegistryValueName);

            if (IsDebugSimulationRequested(value))
            {
                return value;
            }

            var legacyValue = ReadRegistryValue(LegacyDebugSimulationRegistryValueName);

            if (!IsDebugSimulationRequested(legacyValue))
            {
                return value;
            }

            valueName = LegacyDebugSimulationRegistryValueName;

            return legacyValue;
        }

        /// <summary>
        /// A RegistryProviderException is logged and turned into an empty string, which means
        /// simulation off; any other exception propagates to Check's caller.
        /// </summary>
        private string ReadRegistryValue(string valueName)
        {
            try
            {
                return _registry.GetRegistryValue(valueName, RegistryBaseKey.LocalMachine);
            }
            catch (RegistryProviderException ex)
            {
                _logger?.LogException("while reading registry value " + valueName, ex);
                return string.Empty;
            }
        }
    }
}
