using VellaRix;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using RallaTix_Wsus;

namespace PellaVo
{
    public class WsusMaintenance
    {
        /// <summary>
        /// Searches for and returns the list of unreferenced wsus packages.
        /// </summary>
        /// <returns>
        /// The list of unreferenced wsus packages.
        /// </returns>
        public static List<string> GetUnreferencedPackageFolders()
        {
            var unreferencedPackageFolders = new List<string>();
            var wsusUtilPath = GetWsusUtilPath();
            // An empty path means neither install location exists; the else branch then logs and
            // throws instead of returning an empty list.
            if(!string.IsNullOrEmpty(wsusUtilPath))
            {
                Logger.Write("Searching for unreferenced package folders…");
                var startInfo = new ProcessStartInfo(wsusUtilPath)
                {
                    Arguments = "listunreferencedpackagefolders",
                    CreateNoWindow = true,
                    LoadUserProfile = false,
                    RedirectStandardOutput = true,
                    UseShellExecute = false,
                    WindowStyle = ProcessWindowStyle.Hidden
                };
                var process = Process.Start(startInfo);
                // Line breaks are stripped so the tool's output becomes one string; the pattern
                // below then finds each folder path inside it, including any path split across
                // lines.
                var result = process.StandardOutput.ReadToEnd().Replace("\r\n", string.Empty);
                // Output is read to the end before waiting, so a full redirected stdout pipe
                // cannot block the tool while this method waits for it to exit.
                process.WaitForExit();
                var wsusUtilHelper = new WsusHelper();
                var unreferencedPackagesFolderPath = wsusUtilHelper.GetLocalContentDirPath();
                Logger.Write("Searching unreferenced packages folders into: " + unreferencedPackagesFolderPath );

                // ex.:
                // G:\WSUSContent\8a8fe3ec-484c-4284-9246-3f6a843e8c59-Upgrade-012.00.007.00.054
                var pattern = Regex.Escape(unreferencedPackagesFolderPath) + "\\\\[a-f0-9]{8}-[a-f0-9]{4}-[a-f0-9]{4}-[a-f0-9]{4}-[a-f0-9]{12}"
                    + "(?:-[^\\s\\\\]*?(?=" + Regex.Escape(unreferencedPackagesFolderPath) + "\\\\|\\s|$))?";
                // IgnoreCase lets the hex GUID part match either letter case. A suffix after the
                // last 12 hex digits is kept when it runs up to the next folder path, whitespace or
                // the end.
                var paths = Regex.Matches(result, pattern, RegexOptions.IgnoreCase);
                Logger.Write(string.Format("{0} unreferenced package folder(s) found.", paths.Count));
                foreach (var path in paths)
                {
                    unreferencedPackageFolders.Add(path.ToString());
                }
            }
            else
            {
                Logger.Write("Can't find WsusUtil.exe. [" + wsusUtilPath + "]", Logger.Severity.Errors);
                throw new FileNotFoundException("Can't find WsusUtil.exe.", wsusUtilPath);
            }
            return unreferencedPackageFolders;
        }

        /// <summary>
        /// Gets the path to the WsusUtil.exe tool.
        /// </summary>
        /// <returns>
        /// The path to the WsusUtil.exe tool.
        /// </returns>
        private static string GetWsusUtilPath()
        {
            // Any failure while building or checking the paths is swallowed and reported as an
            // empty string.
            try
            {
                // ex.: C:\Program Files\Update Services\Tools\WsusUtil.exe
                string x64FilePath = Path.Combine(Environment.ExpandEnvironmentVariables("%ProgramW6432%"), "Update Services\\Tools\\WsusUtil.exe");
                // ex.: C:\Program Files (x86)\Update Services\Tools\WsusUtil.exe
                string x86FilePath = Path.Combine(Environment.ExpandEnvironmentVariables("%ProgramFiles(x86)%"), "Update Services\\Tools\\WsusUtil.exe");

                // The 64-bit Program Files location is checked first and wins when both exist.
                if (File.Exists(x64FilePath))
                    return x64FilePath;
                else if (File.Exists(x86FilePath))
                    return x86FilePath;
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }
    }
}
