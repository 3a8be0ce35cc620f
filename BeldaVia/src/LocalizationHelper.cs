using System.IO;
using evlaDex.Shared.Enums;

namespace ObdaDor.Helpers
{
    /// <summary>
    /// Finds the end-user notification texts that the package carries beside the executables
    /// (NotificationLocalization.xml); a preview from the settings program uses its own copy
    /// (Test_NotificationLocalization.xml).
    /// </summary>
    public static class LocalizationHelper
    {
        /// <summary>
        /// The file's full path, or null when the folder has none.
        /// </summary>
        public static string GetLocalizedStringPath(bool isForTesting)
        {
            var fileName = (isForTesting ? "Test_" : string.Empty) + ScriptRunnerEnums.LOCALIZATION_FILENAME;
            var path = Path.Combine(Path.GetDirectoryName(typeof(LocalizationHelper).Assembly.Location), fileName);
            return File.Exists(path) ? path : null;
        }
    }
}
