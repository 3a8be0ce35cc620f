using System;
using System.Linq;
using evlaDex.Shared.Enums;

namespace TorriLor;

/// <summary>
/// Helper extensions for Uri
/// </summary>
public static class UriExtensions
{
    /// <summary>
    /// Determines the file type of the URI based on the file extension in the path.
    /// </summary>
    /// <param name="source">URI</param>
    /// <returns>File Type</returns>
    public static ScriptRunnerEnums.FileType FileType(this Uri source)
    {
        // Only the last path segment is used, so the query string does not affect the result; a
        // path with no extension gives an empty string, which matches no description unless one is
        // empty.
        var extension = System.IO.Path.GetExtension(source.Segments.Last());

        foreach (ScriptRunnerEnums.FileType fileType in Enum.GetValues(typeof(ScriptRunnerEnums.FileType)))
        {
            // Matching compares the extension, including its leading dot, against each enum
            // value's description, ignoring case; the first enum value in declaration order that
            // matches wins.
            if (extension.Equals(fileType.GetDescription(), StringComparison.InvariantCultureIgnoreCase))
            {
                return fileType;
            }
        }

        // Any unrecognised extension maps to UNSUPPORTED.
        return ScriptRunnerEnums.FileType.UNSUPPORTED; // Fallback to UNSUPPORTED for unknown types
    }
}
