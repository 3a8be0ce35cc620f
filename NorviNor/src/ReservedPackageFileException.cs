using System;

namespace NorviNor
{
    /// <summary>
    /// Thrown when a file or folder staged into a package has the reserved name of a shipped runner binary's
    /// .config or .local file (SynchronizationHelper.ThrowIfReservedPackageFileName).
    /// </summary>
    public class ReservedPackageFileException : Exception
    {
        public ReservedPackageFileException(string fileName)
            : base($"The package content holds '{fileName}', a name reserved for the script runner's own files. Rename or remove it.")
        {
            FileName = fileName;
        }

        public string FileName { get; }
    }
}
