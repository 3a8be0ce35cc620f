using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using Microsoft.Win32;
using System;
using System.IO;
using System.IO.Compression;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Service-side diagnostics for the Config API: the service's log folder (registry value
    /// <c>LogPath</c>, else the Logs folder beside the service), a ZIP of it, and the path of
    /// ConfigMgr's wsyncmgr.log on a site server.
    /// </summary>
    public class DiagnosticsService : IDiagnosticsService
    {
        private readonly VelverenLogger _logger;

        public DiagnosticsService(ILoggerFactory loggerFactory)
        {
            _logger = loggerFactory.CreateInstance(nameof(DiagnosticsService));
        }

        public string GetLogDirectory()
        {
            return VellaRix.Logger.GetLogPath();
        }

        /// <summary>
        /// Zips the files of the log folder. The logger keeps its current file open, so files are
        /// read with FileShare.ReadWrite. Returns null when the folder is missing or cannot be read.
        /// </summary>
        public byte[] CollectServiceLogsZip()
        {
            try
            {
                string logDirectory = GetLogDirectory();
                if (string.IsNullOrWhiteSpace(logDirectory) || !Directory.Exists(logDirectory))
                {
                    _logger.LogWarning($"Log folder '{logDirectory}' not found; no diagnostic archive created.");
                    return null;
                }

                using (var buffer = new MemoryStream())
                {
                    using (var archive = new ZipArchive(buffer, ZipArchiveMode.Create, true))
                    {
                        foreach (string file in Directory.GetFiles(logDirectory))
                        {
                            ZipArchiveEntry entry = archive.CreateEntry(Path.GetFileName(file), CompressionLevel.Optimal);
                            using (var source = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                            using (Stream target = entry.Open())
                            {
                                source.CopyTo(target);
                            }
                        }
                    }

                    return buffer.ToArray();
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while collecting the service logs", ex);
                return null;
            }
        }

        /// <summary>
        /// <c>{ConfigMgr installation directory}\Logs\wsyncmgr.log</c>, from
        /// HKLM\SOFTWARE\Microsoft\SMS\Setup; empty when ConfigMgr is not installed here.
        /// </summary>
        public string GetWsyncmgrLogPath()
        {
            try
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\SMS\Setup", false))
                {
                    string configMgrDirectory = key?.GetValue("Installation directory") as string;
                    return string.IsNullOrEmpty(configMgrDirectory)
                        ? string.Empty
                        : Path.Combine(configMgrDirectory, "Logs", "wsyncmgr.log");
                }
            }
            catch (Exception ex)
            {
                _logger.LogException("while resolving the ConfigMgr wsyncmgr.log path", ex);
                return string.Empty;
            }
        }
    }
}
