using System;
using System.Diagnostics;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Every method returns false instead of throwing. Blank input returns false without trying,
    /// and failures are logged only when a logger is given.
    /// </summary>
    public static class NavigationHelper
    {
        /// <summary>
        /// Opens the specified URL in the default web browser
        /// </summary>
        /// <param name="url">The URL to open</param>
        /// <param name="logger">Optional logger for error logging</param>
        /// <returns>True if the URL was successfully opened, otherwise false</returns>
        public static bool OpenUrl(string url, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(url))
                return false;

            try
            {
                // UseShellExecute lets the system open a URL with its registered handler, such as
                // the default browser. Without it, Process.Start would treat the URL as an
                // executable path.
                Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
                return true;
            }
            catch (Exception ex)
            {
                logger?.LogException($"while opening URL: {url}", ex);
                return false;
            }
        }

        /// <summary>
        /// Opens the specified URL in the default web browser
        /// </summary>
        /// <param name="url">The URL to open</param>
        /// <returns>True if the URL was successfully opened, otherwise false</returns>
        public static bool OpenUrl(ref string url)
        {
            return OpenUrl(url, null);
        }

        /// <summary>
        /// Opens a file or folder using the default application associated with its file type
        /// </summary>
        /// <param name="path">The file or folder path to open</param>
        /// <param name="logger">Optional logger for error logging</param>
        /// <returns>True if the path was successfully opened, otherwise false</returns>
        public static bool OpenPath(string path, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(path))
                return false;

            try
            {
                Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
                return true;
            }
            catch (Exception ex)
            {
                logger?.LogException($"while opening path: {path}", ex);
                return false;
            }
        }

        /// <summary>
        /// Opens a folder in File Explorer
        /// </summary>
        /// <param name="folderPath">The folder path to open</param>
        /// <param name="logger">Optional logger for error logging</param>
        /// <returns>True if the folder was successfully opened, otherwise false</returns>
        public static bool OpenFolder(string folderPath, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(folderPath))
                return false;

            try
            {
                // The path goes to explorer.exe as a single argument, so its existence is not
                // checked here. Process.Start succeeds even when Explorer then shows an error.
                Process.Start("explorer.exe", folderPath);
                return true;
            }
            catch (Exception ex)
            {
                logger?.LogException($"while opening folder: {folderPath}", ex);
                return false;
            }
        }

        /// <summary>
        /// Opens the folder containing the specified file and selects the file in File Explorer
        /// </summary>
        /// <param name="filePath">The file path to locate</param>
        /// <param name="logger">Optional logger for error logging</param>
        /// <returns>True if the folder was successfully opened, otherwise false</returns>
        public static bool OpenFolderAndSelectFile(string filePath, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(filePath))
                return false;

            try
            {
                // The quotes keep a path that contains spaces as one argument to /select.
                Process.Start("explorer.exe", $"/select,\"{filePath}\"");
                return true;
            }
            catch (Exception ex)
            {
                logger?.LogException($"while opening folder for file: {filePath}", ex);
                return false;
            }
        }

        /// <summary>
        /// Starts a process using the specified file name and optional arguments
        /// </summary>
        /// <param name="fileName">The file or application to start</param>
        /// <param name="arguments">Optional command-line arguments to pass to the process</param>
        /// <param name="useShellExecute">Whether to use the OS shell to start the process</param>
        /// <param name="logger">Optional logger for error logging</param>
        /// <returns>True if the process was successfully started, otherwise false</returns>
        public static bool StartProcess(string fileName, string arguments = null, bool useShellExecute = true, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(fileName))
                return false;

            try
            {
                var startInfo = new ProcessStartInfo(fileName)
                {
                    UseShellExecute = useShellExecute
                };

                if (!string.IsNullOrWhiteSpace(arguments))
                    startInfo.Arguments = arguments;

                Process.Start(startInfo);
                return true;
            }
            catch (Exception ex)
            {
                logger?.LogException($"while starting process: {fileName}", ex);
                return false;
            }
        }
    }
}
