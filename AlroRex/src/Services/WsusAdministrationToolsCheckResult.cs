/*
 * Holds the outcome of a check for missing files, split into blocking files, which make the tools
 * count as not installed, and warning files, which only add a warning. The constructor normalizes
 * both lists once and builds the error and warning messages up front, so every property is fixed
 * after construction.
 */
namespace AlroRex.Services
{
  using System;
  using System.Collections.Generic;
  using System.Linq;

  public sealed class WsusAdministrationToolsCheckResult
  {
    /// <summary>
    /// Treats every given file as blocking, with no warning files.
    /// </summary>
    public WsusAdministrationToolsCheckResult(IEnumerable<string> missingFiles, string serverName = null)
        : this(missingFiles, Enumerable.Empty<string>(), serverName)
    {
    }

    public WsusAdministrationToolsCheckResult(IEnumerable<string> missingBlockingFiles, IEnumerable<string> missingWarningFiles, string serverName = null)
    {
      if (missingBlockingFiles == null)
      {
        throw new ArgumentNullException("missingBlockingFiles");
      }

      if (missingWarningFiles == null)
      {
        throw new ArgumentNullException("missingWarningFiles");
      }

      ServerName = WsusAdministrationToolsChecker.ResolveServerName(serverName);
      // Drops blank paths and case-insensitive duplicates, keeping the first spelling seen; for
      // example a.dll, A.DLL and a blank entry give just a.dll.
      MissingBlockingFiles = missingBlockingFiles.Where(path => !string.IsNullOrWhiteSpace(path))
                                                .Distinct(StringComparer.OrdinalIgnoreCase)
                                                .ToArray();
      // Must run after the blocking list is set, because a path found in both lists counts only as
      // blocking.
      MissingWarningFiles = missingWarningFiles.Where(path => !string.IsNullOrWhiteSpace(path))
                                               .Where(path => !MissingBlockingFiles.Contains(path, StringComparer.OrdinalIgnoreCase))
                                               .Distinct(StringComparer.OrdinalIgnoreCase)
                                               .ToArray();
      MissingFiles = MissingBlockingFiles.Concat(MissingWarningFiles).ToArray();
      // IsInstalled reads MissingBlockingFiles, so this line depends on the assignments above it.
      ErrorMessage = IsInstalled ? string.Empty : WsusAdministrationToolsChecker.CreateMissingToolsMessage(MissingBlockingFiles, MissingWarningFiles, ServerName);
      WarningMessage = HasWarnings ? WsusAdministrationToolsChecker.CreateMissingSchemaWarningMessage(MissingWarningFiles, ServerName) : string.Empty;
    }

    public bool IsInstalled => MissingBlockingFiles.Count == 0;
    public bool HasWarnings => MissingWarningFiles.Count > 0;
    public string ErrorMessage { get; }
    public IReadOnlyList<string> MissingBlockingFiles { get; }
    public IReadOnlyList<string> MissingFiles { get; }
    public IReadOnlyList<string> MissingWarningFiles { get; }
    public string ServerName { get; }
    public string WarningMessage { get; }
  }
}
