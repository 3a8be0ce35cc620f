using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;

namespace VellaRix
{
    /// <summary>
    /// Writes log entries to a rolling log file.
    /// </summary>
    public class Logger
    {
        public enum Severity
        {
            Debug,
            Information,
            Warning,
            Errors
        }

        private const int _oneMegaByte = 1048576;
        private static string _defaultLogPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Logs");
        /// <summary>
        /// This runs during static initialization, so the registry is read once when the type is
        /// first used. After that only ReloadLogPath or SetLogPath change the path.
        /// </summary>
        private static string _logPath = Environment.ExpandEnvironmentVariables(GetLogPath());
        private static string _logFilename = "RallaTix.log";
        /// <summary>
        /// The size is in megabytes and is compared with the file length in GetLogWriter.
        /// </summary>
        private static int _maxFileSize = 3;
        private static int _maxLogCount = 5;
        private static Severity _minimumSeverity = Severity.Debug;
        private static bool _isInitialized = false;

        /// <summary>
        /// Determines the log path based on the log path location and the file name.
        /// </summary>
        public static string FullPath
        {
            get
            {
                return Path.Combine(Environment.ExpandEnvironmentVariables(_logPath), _logFilename);
            }
        }

        /// <summary>
        /// The maximum file size (in MB) the log can be before getting rolled over.
        /// </summary>
        public static int MaximumFileSize
        {
            get { return _maxFileSize; }
            // Values below 1 are ignored and the previous size is kept.
            set { if (value >= 1) { _maxFileSize = value; } }
        }

        /// <summary>
        /// The maximum log rollover count before the oldest is deleted.
        /// </summary>
        public static int MaximumLogCount
        {
            get { return _maxLogCount; }
            // The count is clamped to the range 2 to 10. For example, 0 becomes 2 and 50 becomes
            // 10.
            set { _maxLogCount = Math.Max(2, Math.Min(10, value)); }
        }

        /// <summary>
        /// Determines the minimum severity the logger will log. 
        /// </summary>
        public static Severity MinimumSeverity
        {
            get { return _minimumSeverity; }
            set { if (Enum.IsDefined(typeof(Severity), value)) { _minimumSeverity = value; } }
        }

        /// <summary>
        /// Determines whether the logger is initialized.
        /// </summary>
        public static bool IsInitalized
        {
            get { return _isInitialized; }
            private set { _isInitialized = value; }
        }

        /// <summary>
        /// Initializes the Logger with minimum log level, max file size, and max log count.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Initialize(Severity logLevel, int maxFileSize, int maxLogCount)
        {
            // Unlike the property setters, Initialize stores the values exactly as given, without
            // the 1 MB minimum or the 2 to 10 clamp.
            _minimumSeverity = logLevel;
            _maxFileSize = maxFileSize;
            _maxLogCount = maxLogCount;
            _isInitialized = true;
        }

        /// <summary>
        /// Reloads the log path from the registry.
        /// </summary>
        /// <summary>
        /// Writes this process's log to the given folder; the LogPath in the registry stays as it is.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Initialize(string logPath)
        {
            _logPath = Environment.ExpandEnvironmentVariables(logPath);
            _isInitialized = true;
        }

        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void ReloadLogPath()
        {
            _logPath = Environment.ExpandEnvironmentVariables(GetLogPath());
        }

        /// <summary>
        /// Writes text to the log file at the specified severity level.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Write(string text, Severity logLevel = Severity.Information)
        {
            try
            {
                string className = string.Empty;

                try
                {
                    var stackTrace = new StackTrace();
                    // Frame 1 is the direct caller of Write. When Write is called from
                    // WriteException, the component becomes Logger rather than the class that
                    // raised the error.
                    var method = stackTrace.GetFrame(1).GetMethod();
                    className = method.ReflectedType.Name;
                }
                catch
                {
                    className = "Generic";
                }

                // The name lookup above runs even when the entry is filtered out by severity.
                if (logLevel >= MinimumSeverity)
                {
                    StreamWriter writer = null;

                    if (!Directory.Exists(_logPath))
                    {
                        Directory.CreateDirectory(_logPath);
                    }

                    writer = GetLogWriter(FullPath);

                    if (writer != null)
                    {
                        DateTime now = DateTime.Now;
                        string time = now.ToString("HH:mm:ss.ffffff", CultureInfo.InvariantCulture);
                        string date = now.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture);
                        int threadID = Thread.CurrentThread.ManagedThreadId;
                        // The thread name is added to the component field only when one is set.
                        // The managed thread id always goes in the thread field.
                        string thread = string.IsNullOrEmpty(Thread.CurrentThread.Name) ? "" : " [" + Thread.CurrentThread.Name + "]";
                        string type = GetLogType(logLevel);

                        // Each line uses the CMTrace format, with the text inside the LOG markers
                        // and the metadata as attributes. Type is 1, 2 or 3 from GetLogType.
                        writer.WriteLine(string.Format("<![LOG[{0}]LOG]!><time=\"{1}\" date=\"{2}\" component=\"{3}{4}\" context=\"\" type=\"{5}\" thread=\"{6}\" file=\"\">",
                                                        new object[] { text, time, date, className, thread, type, threadID }));
                        writer.Flush();
                        writer.Close();
                        writer.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // When a write fails, the registry folder is checked and the log path may be
                // reset. The write itself is not retried, so the entry is lost.
                CheckLogFolderInvalid();
                ex.GetType();
            }
        }

        /// <summary>
        /// Checks if the log folder is invalid and sets a default log path if needed.
        /// </summary>
        private static void CheckLogFolderInvalid()
        {
            try
            {
                var logPath = GetLogPathDirectory();

                // Directory doesn't exist in the specified location
                if (!Directory.Exists(logPath))
                {
                    string installDir = string.Empty;

                    try
                    {
                        // Open the registry key where the installation path is stored
                        using (Microsoft.Win32.RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine)
                        using (Microsoft.Win32.RegistryKey key = hklm.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service"))
                        {
                            if (key != null)
                            {
                                // Retrieve the "Path" value from the registry key
                                installDir = key.GetValue("Path", string.Empty).ToString();
                                // The install folder itself becomes the new log folder, and
                                // SetLogPath writes it to the registry.
                                string defaultLogPath = installDir;

                                SetLogPath(defaultLogPath);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine("An error occurred while getting the RallaTix Publisher installation directory: " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occurred while setting the Default Log directory: " + ex.Message);
            }
        }

        /// <summary>
        /// Gets the log path directory from the registry.
        /// </summary>
        private static string GetLogPathDirectory()
        {
            string logPath = string.Empty;

            try
            {
                // Open the registry key where the installation path is stored
                using (Microsoft.Win32.RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine)
                using (Microsoft.Win32.RegistryKey key = hklm.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service"))
                {
                    if (key != null)
                    {
                        // Retrieve the "LogPath" value from the registry key
                        logPath = key.GetValue("LogPath", string.Empty).ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occurred while getting the Log Path directory: " + ex.Message);
            }

            return logPath;
        }

        /// <summary>
        /// Writes an exception to the log file with a customizable text message.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void WriteException(string text, Exception ex, Severity logLevel = Severity.Errors, string kbUrl = "", bool printStackTrace = false)
        {
            try
            {
                if (ex is AggregateException)
                {
                    WriteAggregateException(text, (AggregateException)ex, logLevel, kbUrl);
                }
                else
                {
                    var expBase = ex.GetBaseException();
                    // The message uses the innermost exception's text and type, but the HResult of
                    // the outer exception.
                    Write(string.Format("An error occurred {0}: {1} {2} HResult: {3}{4}", text, expBase.Message, GetExceptionTypeFullName(expBase), ex.HResult, !string.IsNullOrWhiteSpace(kbUrl) ? ". Please see kb: " + kbUrl : ""), logLevel);

                    if (printStackTrace)
                    {
                        Write("Stack Trace: " + expBase.StackTrace, logLevel);
                    }
                }
            }
            catch (Exception loggingException)
            {
                // This fallback runs inside the same synchronized lock. Monitor locks are
                // re-entrant, so calling Write here does not deadlock.
                Write(string.Format("An exception occurred but we were unable to log the message. {0}. {1}", loggingException.Message, loggingException.GetType()), Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Gets the full name of the exception type.
        /// </summary>
        public static string GetExceptionTypeFullName(Exception ex)
        {
            string typeName = string.Empty;

            try
            {
                typeName = ex.GetType().FullName;
            }
            catch { }

            return "[" + typeName + "]";
        }

        /// <summary>
        /// Writes an aggregate exception to the log file with a customizable text message.
        /// </summary>
        public static void WriteAggregateException(string text, AggregateException ex, Severity logLevel = Severity.Errors, string kbUrl = "")
        {
            try
            {
                string exceptions = string.Empty;

                foreach (var e in ex.Flatten().InnerExceptions)
                {
                    exceptions += string.Format("{0}---> {1} {2} HResult: {3}", Environment.NewLine, e.Message, GetExceptionTypeFullName(e), e.HResult);
                }

                Write("An error occurred " + text + ": " + exceptions + (string.IsNullOrWhiteSpace(kbUrl) ? "" : ". Please see kb: " + kbUrl), logLevel);
            }
            catch (Exception loggingException)
            {
                Write(string.Format("An aggregateException occurred but we were unable to log the message. {0}. {1}", loggingException.Message, loggingException.GetType()), Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Gets the log type based on the severity level.
        /// </summary>
        private static string GetLogType(Severity logLevel)
        {
            try
            {
                switch (logLevel)
                {
                    // Debug and Information both fall through to type 1.
                    case Severity.Warning: return "2";
                    case Severity.Errors: return "3";
                }
            }
            catch (Exception ex)
            {
                ex.GetType();
            }

            return "1";
        }

        /// <summary>
        /// Serializes all logging opperations. This should prevent access to the file from multiple threads.
        /// </summary>
        /// <param name="logPath"></param>
        [MethodImpl(MethodImplOptions.Synchronized)]
        static StreamWriter GetLogWriter(string logPath)
        {
            FileInfo info = new FileInfo(logPath);
            StreamWriter writer = null;

            try
            {
                // Moving, rolling over and clean-up happen only when the log file already exists.
                // A new file is simply created.
                if (info.Exists)
                {
                    MoveLogsToLogPathIfNeeded();

                    // The limit is in bytes. For example, with the default of 3, the file rolls
                    // over once it is larger than 3 × 1048576 = 3145728 bytes.
                    if (info.Length > (MaximumFileSize * _oneMegaByte))
                    {
                        //************************************************************
                        // Roll over the log file as it is now larger than the 
                        // maximum allowable size.
                        //************************************************************
                        CreateRolledOverLog(info, logPath);
                    }

                    //************************************************************
                    // Walk through the log directory and clean up the oldest logs
                    // if they exceed the maximum allowable log count.
                    //************************************************************
                    CleanUpOldLogs(info);
                }

                writer = new StreamWriter(logPath, true);
            }
            catch { }

            return writer;
        }

        /// <summary>
        /// Moves logs to the log path if needed.
        /// </summary>
        public static void MoveLogsToLogPathIfNeeded()
        {
            try
            {
                string expandedPath = Environment.ExpandEnvironmentVariables(_logPath);
                DirectoryInfo destinationLogFolder = new DirectoryInfo(expandedPath);

                // This runs only when the log folder is named ...Logs. In that case any .log or
                // .lo_ files in its parent folder are moved into it.
                if (destinationLogFolder.Name.EndsWith("Logs", StringComparison.OrdinalIgnoreCase))
                {
                    DirectoryInfo sourceLogsFolder = new DirectoryInfo(destinationLogFolder.FullName);
                    string[] patterns = new string[] { "*.log", "*.lo_" };

                    foreach (string pattern in patterns)
                    {
                        foreach (FileInfo sourceFileInfo in sourceLogsFolder.Parent.GetFiles(pattern, SearchOption.TopDirectoryOnly))
                        {
                            string fullDestinationPath = Path.Combine(sourceLogsFolder.FullName, sourceFileInfo.Name);
                            try
                            {
                                if (System.IO.File.Exists(fullDestinationPath))
                                {
                                    // A name collision gets a timestamped name instead. Two
                                    // collisions in the same second make MoveTo fail, and that
                                    // file is left where it is.
                                    fullDestinationPath = GetTimestampedFileName(destinationLogFolder.FullName, sourceFileInfo);
                                }
                                sourceFileInfo.MoveTo(fullDestinationPath);
                            }
                            catch
                            { }
                        }
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Creates a new log as the current log has exceeded the maximum file size.
        /// </summary>
        public static void CreateRolledOverLog(System.IO.FileInfo info, string logPath)
        {
            try
            {
                // For example, RallaTix.log rolled over at 14:05:09 on 2 March 2024 becomes
                // RallaTix-20240302-140509.log. The timestamp has one-second resolution.
                string newFileName = GetTimestampedFileName(info.DirectoryName, info);

                if (System.IO.File.Exists(newFileName))
                {
                    //********************************************************
                    //Delete the file if the logger tries to write a log at exactly the same time.
                    //This should prevent "Cannot create a file when that file already exists." Exception
                    //********************************************************
                    System.IO.File.Delete(newFileName);
                }

                System.IO.File.Move(logPath, newFileName);
            }
            catch { }
        }

        private static string GetTimestampedFileName(string directory, System.IO.FileInfo file)
        {
            // Generate the new filename
            string newLogFileName = Path.GetFileNameWithoutExtension(file.Name);
            string newLogFileExtension = file.Extension;
            string timestamp = DateTime.Now.ToString("yyyyMMdd-HHmmss");
            string newFileName = newLogFileName + "-" + timestamp + newLogFileExtension;

            return Path.Combine(directory, newFileName);
        }

        /// <summary>
        /// Cleans up rolled over log files with the .lo_ and .log extensions.
        /// </summary>
        /// <param name="info"></param>
        public static void CleanUpOldLogs(System.IO.FileInfo info)
        {
            CleanUpOldLogsByExtension(info, "*.lo_");
            CleanUpOldLogsByExtension(info, "*.log");
        }

        private static void CleanUpOldLogsByExtension(System.IO.FileInfo info, string extensionPattern)
        {
            // The ?????????-?????? pattern matches only the timestamp names from
            // GetTimestampedFileName, so the live log is never deleted here.
            string searchPattern = Path.GetFileNameWithoutExtension(info.Name) + "-????????-??????" + extensionPattern;
            // Ordinal ordering of yyyyMMdd-HHmmss names is chronological, so Take removes the
            // oldest files first.
            var directoryFiles = Directory.EnumerateFiles(info.DirectoryName, searchPattern)
                                          .OrderBy(f => f)
                                          .ToList();

            if (directoryFiles.Count >= MaximumLogCount)
            {
                // One slot is kept free for the next rollover. For example, with 5 files and a
                // maximum of 5, diff = 5 + 1 − 5 = 1, which leaves 4 old files.
                int diff = (directoryFiles.Count + 1) - MaximumLogCount;

                foreach (var file in directoryFiles.Take(diff))
                {
                    try
                    {
                        File.Delete(file);
                    }
                    catch { }
                }
            }
        }

        /// <summary>
        /// Gets the log path from the registry.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static string GetLogPath()
        {
            try
            {
                using (Microsoft.Win32.RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine)
                using (Microsoft.Win32.RegistryKey key = hklm.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", false))
                {
                    // If the key is missing, key is null and the exception is caught, so the
                    // default path is returned.
                    return key.GetValue("LogPath", _defaultLogPath).ToString();
                }
            }
            catch { }

            return _defaultLogPath;
        }

        /// <summary>
        /// Sets the log path in the registry.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static DirectoryInfo SetLogPath(string logPath)
        {
            DirectoryInfo info;

            // The folder is created before the registry is touched. An empty or invalid path
            // throws here, before any state changes.
            if (!System.IO.Directory.Exists(logPath))
            {
                info = System.IO.Directory.CreateDirectory(logPath);
            }
            else
            {
                //Throws an exception if there is an issue.
                info = new DirectoryInfo(logPath);
            }

            try
            {
                using (Microsoft.Win32.RegistryKey hklm = Microsoft.Win32.Registry.LocalMachine)
                using (Microsoft.Win32.RegistryKey key = hklm.OpenSubKey(@"SOFTWARE\RallaTix Publishing Service", true))
                {
                    //Set the default log path to what the user set. LogPath library variable will be used for writing (Logger.Write())
                    if (!string.IsNullOrEmpty(logPath))
                    {
                        // The field keeps the expanded path, but the registry stores the full path
                        // that DirectoryInfo resolved.
                        _logPath = Environment.ExpandEnvironmentVariables(logPath);
                        key.SetValue("LogPath", info.FullName, Microsoft.Win32.RegistryValueKind.String);
                    }
                    else
                    {
                        //Set the default log path to _defaultLogPath if an empty string is used as the default path.
                        _logPath = _defaultLogPath;
                        // If the key cannot be opened for writing, for example without admin
                        // rights, the exception is caught, _logPath is left as it was, and the
                        // caller still gets info.
                        key.DeleteValue("LogPath", false);
                    }

                    key.Close();
                }
            }
            catch { }

            return info;
        }
    }
}
