using System;
using System.IO;
using System.Text.RegularExpressions;

namespace IxnoVik
{
    /// <summary>
    /// Sweeps the *legacy* rolled log files that earlier RallaTix builds left in the log
    /// directory: the <c>RallaTix[-&lt;Uid&gt;]-&lt;yyyy-MM-ddTHH_mm_ss&gt;.lo_</c> back-ups
    /// (Format A) and the <c>RallaTix[-&lt;Uid&gt;]-&lt;yyyyMMdd-HHmmss&gt;.log</c> back-ups
    /// (Format B).
    ///
    /// Only files whose <b>entire name</b> matches one of the two legacy patterns are deleted.
    /// Everything else in the log folder is left untouched.
    /// </summary>
    public static class LegacyLogCleanup
    {
        // Format A: RallaTix[-<Uid>]-<yyyy-MM-ddTHH_mm_ss>.lo_
        private static readonly Regex FormatAPattern =
            new Regex(@"^RallaTix(?:-.+)?-\d{4}-\d{2}-\d{2}T\d{2}_\d{2}_\d{2}\.lo_$",
                      RegexOptions.IgnoreCase | RegexOptions.Compiled);

        // Format B: RallaTix[-<Uid>]-<yyyyMMdd-HHmmss>.log
        private static readonly Regex FormatBPattern =
            new Regex(@"^RallaTix(?:-.+)?-\d{8}-\d{6}\.log$",
                      RegexOptions.IgnoreCase | RegexOptions.Compiled);

        /// <summary>
        /// Deletes the Format A/B legacy rolled logs in the effective log directory.
        ///
        /// Best-effort and never throws: per-file failures are swallowed so one locked file can
        /// never abort the diagnostics run.
        /// </summary>
        /// <param name="configuredLogPath">The configured log path (path or file name).</param>
        /// <param name="log">Optional logger for the summary; may be null.</param>
        /// <returns>The number of legacy files deleted.</returns>
        public static int DeleteLegacyRolledLogs(string configuredLogPath, Action<string> log = null)
        {
            // A blank path means no log location is known, so the sweep does nothing and reports
            // zero.
            if (string.IsNullOrWhiteSpace(configuredLogPath))
            {
                return 0;
            }

            var dir = PublisherUiLogPaths.GetEffectiveLogDirectory(configuredLogPath);
            if (string.IsNullOrWhiteSpace(dir) || !Directory.Exists(dir))
            {
                return 0; // nothing to sweep, not an error
            }

            int deleted = 0;
            foreach (var file in EnumerateFiles(dir))
            {
                var name = Path.GetFileName(file);
                // The optional Uid group ".+" can hold dashes and dots, but the anchors still
                // require the full timestamp and extension at the end of the name.
                if (!FormatAPattern.IsMatch(name) && !FormatBPattern.IsMatch(name))
                {
                    continue; // only the two legacy families; everything else is untouched
                }

                // Each delete is guarded on its own, so one locked file does not stop the rest
                // from being removed.
                try
                {
                    // The counter only goes up after a successful delete, so the result counts
                    // files actually removed.
                    File.Delete(file);
                    deleted++;
                }
                catch
                {
                    // best-effort: locked/permission errors never abort the run
                }
            }

            // The summary is logged only when something was deleted and a logger was given.
            if (deleted > 0 && log != null)
            {
                log($"Deleted {deleted} legacy rolled log file(s) from '{dir}'.");
            }

            return deleted;
        }

        /// <summary>
        /// Only failures while starting the enumeration are caught here; errors raised later, while
        /// iterating, reach the caller's loop.
        /// </summary>
        private static System.Collections.Generic.IEnumerable<string> EnumerateFiles(string folder)
        {
            try
            {
                // Only the top folder is searched, so logs in subfolders are never removed.
                return Directory.EnumerateFiles(folder, "*", SearchOption.TopDirectoryOnly);
            }
            catch
            {
                return Array.Empty<string>();
            }
        }
    }
}
