/*
 * Deletes .lnk shortcuts from one desktop folder when their file names contain any of the given
 * fragments. DeleteShortcuts picks the folder from the installation behavior and lists its
 * top-level shortcuts once through GetDesktopShortcuts. It then hands that same list to
 * DeleteShortcut for each fragment and adds up the per-fragment counts. Errors in listing or
 * deleting are logged rather than thrown, and the returned count is zero when nothing was removed.
 */
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BeldaVia
{
    public static class DesktopShortcutRemover
    {
        public static int DeleteShortcuts(List<string> shortcutList, ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            int shortcutsDeleted = 0;
            // Only log messages use this label. System and Any both map to the all-users desktop.
            // Every other value is labelled user, including values that GetDesktopShortcuts
            // rejects with an empty list.
            string deletionType = installationBehavior == ScriptRunnerEnums.InstallationBehavior.System
                || installationBehavior == ScriptRunnerEnums.InstallationBehavior.Any ? "public" : "user";
            try
            {
                Logger.Write($"Searching for shortcuts in {deletionType} profile desktop", Logger.Severity.Information);
                // The folder is listed once and the list is reused for every fragment, so a
                // shortcut added to the desktop during the loop is not seen.
                List<FileInfo> notepadPPShortcuts = GetDesktopShortcuts(installationBehavior);
                Logger.Write($"{notepadPPShortcuts.Count} shortcuts in {deletionType} profile desktop", Logger.Severity.Debug);
                if (notepadPPShortcuts.Any())
                {
                    Logger.Write("List of shortcuts found: " + string.Join(",", notepadPPShortcuts.Select(ds => $"[{ds.Name}]")), Logger.Severity.Information);
                }
                // Counts add up across fragments. An exception escaping here stops the remaining
                // fragments, but failures on single files are caught inside DeleteShortcut.
                foreach (string shortcutName in shortcutList)
                {
                    shortcutsDeleted += DeleteShortcut(shortcutName, notepadPPShortcuts, deletionType);
                }
            }
            catch (Exception e)
            {
                Logger.Write($"An error occurred while deleting {deletionType} shortcut: " + e.Message, Logger.Severity.Errors);
            }

            // Picks the singular or plural form: a count of 1 logs "1 shortcut has been deleted",
            // and a count of 3 logs "3 shortcuts have been deleted".
            if (shortcutsDeleted > 0)
            {
                Logger.Write($"{shortcutsDeleted} shortcut{(shortcutsDeleted > 1 ? "s have" : " has")} been deleted in {deletionType} profile desktop",
                    Logger.Severity.Information);
            }
            else
            {
                Logger.Write($"No shortcut has been deleted in {deletionType} profile desktop", Logger.Severity.Information);
            }
            return shortcutsDeleted;
        }

        /// <summary>
        /// Matches by case-insensitive substring, not by exact name: the fragment "editor" matches
        /// both "Editor.lnk" and "My Editor Tools.lnk". Returns the number of matching files whose
        /// Delete call did not throw. A failed delete is logged as a warning and the loop moves on.
        /// </summary>
        private static int DeleteShortcut(string shortcutToDelete, List<FileInfo> allShortcuts, string shortcutType)
        {
            int shortcutsDeleted = 0;
            // Both sides are lowered with the invariant culture so that matching does not change
            // with the machine's locale, such as the Turkish dotted and dotless i.
            string shortcutToDeleteLower = shortcutToDelete.ToLower(System.Globalization.CultureInfo.InvariantCulture);
            try
            {
                foreach (FileInfo desktopShortcut in allShortcuts)
                {
                    if (desktopShortcut.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture).Contains(shortcutToDeleteLower))
                    {
                        Logger.Write("Deleting shortcut: " + desktopShortcut.FullName, Logger.Severity.Information);
                        try
                        {
                            desktopShortcut.Delete();
                            shortcutsDeleted++;
                        }
                        catch (Exception e)
                        {
                            Logger.Write($"An error occurred while deleting {shortcutType} shortcut: " + e.Message, Logger.Severity.Warning);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Write($"An error occurred while deleting {shortcutType} shortcut: " + e.Message, Logger.Severity.Errors);
            }
            return shortcutsDeleted;
        }

        private static List<FileInfo> GetDesktopShortcuts(ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            List<FileInfo> desktopShortcuts = new List<FileInfo>();

            // Only the top level of the desktop folder is searched, so shortcuts inside subfolders
            // are never matched. User reads the current user's desktop, while Any and System share
            // the common desktop.
            switch (installationBehavior)
            {
                case ScriptRunnerEnums.InstallationBehavior.User:
                    desktopShortcuts.AddRange(new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)).GetFiles("*.lnk", SearchOption.TopDirectoryOnly));
                    break;
                case ScriptRunnerEnums.InstallationBehavior.Any:
                case ScriptRunnerEnums.InstallationBehavior.System:
                    desktopShortcuts.AddRange(new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)).GetFiles("*.lnk", SearchOption.TopDirectoryOnly));
                    break;
                // Any other value yields an empty list, so DeleteShortcuts deletes nothing and
                // reports zero.
                default:
                    Logger.Write($"[{installationBehavior}] is not a valid InstallationBehavior in this context.", Logger.Severity.Warning);
                    break;
            }
            return desktopShortcuts;
        }
    }
}
