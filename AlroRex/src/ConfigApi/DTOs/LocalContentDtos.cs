/*
 * Data shapes for a local content repository API: file entries with size, time and upload details,
 * files grouped by product, and responses for listing, space checks, uploads, deletes, root
 * migration, path probes, text and image reads, and tenant icons. Both file-info types build
 * SizeDisplay through LocalContentFileInfo.FormatBytes, so byte formatting lives in one method.
 * Every list property starts as an empty list, so a newly built response never holds a null
 * collection. Flags and counts are plain settable values that the sender must fill in to match the
 * data.
 */
using System;
using System.Collections.Generic;

namespace AlroRex.ConfigApi.DTOs
{
    #region Additional Content (unified Local Update Source + Bundle Sources)

    /// <summary>
    /// Carries both a RelativePath and an absolute FullPath, with upload details alongside the file
    /// system facts.
    /// </summary>
    public class AdditionalContentFileInfo
    {
        public string Name { get; set; }
        public string RelativePath { get; set; }
        public string FullPath { get; set; }
        public long SizeBytes { get; set; }
        /// <summary>
        /// Get-only and derived from SizeBytes. Json.NET writes it out but cannot set it when
        /// reading.
        /// </summary>
        public string SizeDisplay { get { return LocalContentFileInfo.FormatBytes(SizeBytes); } }
        public DateTime LastModifiedUtc { get; set; }

        /// <summary>
        /// Nullable, unlike AdditionalContentMetadataEntry.UploadedUtc, so a file can be listed
        /// without an upload time.
        /// </summary>
        public DateTime? UploadedUtc { get; set; }
        public string UploadedFrom { get; set; }
        public string UploadedBy { get; set; }
    }

    public class AdditionalContentMetadataEntry
    {
        public DateTime UploadedUtc { get; set; }
        public string UploadedFrom { get; set; }
        public string UploadedBy { get; set; }
        public string OwnerAppId { get; set; }
        public string ProductName { get; set; }
    }

    /// <summary>
    /// Files sit under one ProductType, AppId and ProductName, and the list starts empty.
    /// </summary>
    public class AdditionalContentProductGroup
    {
        public string ProductType { get; set; }
        public string AppId { get; set; }
        public string ProductName { get; set; }
        public List<AdditionalContentFileInfo> Files { get; set; } = new List<AdditionalContentFileInfo>();
    }

    public class AdditionalContentFileMove
    {
        public string OldFullPath { get; set; }
        public string NewFullPath { get; set; }
    }

    public class AdditionalContentMigrateRequest
    {
        public string NewPath { get; set; }
    }

    /// <summary>
    /// FileCount is stored separately from Moves, so nothing here keeps it equal to Moves.Count.
    /// </summary>
    public class AdditionalContentMigrateResponse
    {
        public bool Success { get; set; }
        public string OldRoot { get; set; }
        public string NewRoot { get; set; }
        public int FileCount { get; set; }
        public string Message { get; set; }
        public List<AdditionalContentFileMove> Moves { get; set; } = new List<AdditionalContentFileMove>();
    }

    public class AdditionalContentInventoryResponse
    {
        public string RepositoryPath { get; set; }
        public long TotalBytes { get; set; }
        public long AvailableBytes { get; set; }
        public List<AdditionalContentProductGroup> Products { get; set; } = new List<AdditionalContentProductGroup>();
    }

    public class AdditionalContentListResponse
    {
        public string RepositoryPath { get; set; }
        public long TotalBytes { get; set; }
        public long AvailableBytes { get; set; }
        public List<AdditionalContentFileInfo> Files { get; set; } = new List<AdditionalContentFileInfo>();
    }

    /// <summary>
    /// HasSufficientSpace is stored rather than worked out from AvailableBytes and RequiredBytes,
    /// so the sender must set it to match them.
    /// </summary>
    public class AdditionalContentSpaceResponse
    {
        public long TotalBytes { get; set; }
        public long AvailableBytes { get; set; }
        public long RequiredBytes { get; set; }
        public bool HasSufficientSpace { get; set; }
    }

    public class AdditionalContentPathReadableResponse
    {
        public string Path { get; set; }
        public bool Readable { get; set; }
        public string Message { get; set; }
        public bool OutsideContentRoot { get; set; }
    }

    /// <summary>
    /// Content is text; SizeBytes is a separate field, and nothing here ties it to the length of
    /// Content, above all when Truncated is true.
    /// </summary>
    public class AdditionalContentFileContentResponse
    {
        public string Path { get; set; }
        public bool Success { get; set; }
        public string Content { get; set; }
        public string Message { get; set; }
        public bool Truncated { get; set; }
        public long SizeBytes { get; set; }
    }

    public class AdditionalContentImageContentResponse
    {
        public string Path { get; set; }
        public bool Success { get; set; }
        /// <summary>
        /// Json.NET carries byte arrays as Base64 strings, so the JSON payload is about a third
        /// larger than the file.
        /// </summary>
        public byte[] Content { get; set; }
        public string ContentType { get; set; }
        public long SizeBytes { get; set; }
        public string Message { get; set; }
    }

    public class AdditionalContentUploadResponse
    {
        public bool Success { get; set; }
        public string FileName { get; set; }
        public string FullPath { get; set; }
        public string RootFolderPath { get; set; }
        public string Message { get; set; }

        public AdditionalContentFileInfo File { get; set; }
    }

    public class AdditionalContentDeleteResponse
    {
        public bool Success { get; set; }
        public string RelativePath { get; set; }
        public string Message { get; set; }
    }

    public class TenantIconUploadResponse
    {
        public bool Success { get; set; }
        public string FileName { get; set; }
        public string RelativePath { get; set; }
        public string FullPath { get; set; }
        public string Message { get; set; }
    }

    /// <summary>
    /// Content is a byte array, so it also travels as a Base64 string.
    /// </summary>
    public class TenantIconImageContentResponse
    {
        public string RelativePath { get; set; }
        public bool Success { get; set; }
        public byte[] Content { get; set; }
        public string ContentType { get; set; }
        public string Message { get; set; }
    }

    public class TenantIconDeleteResponse
    {
        public bool Success { get; set; }
        public string RelativePath { get; set; }
        public string Message { get; set; }
    }

    #endregion

    #region File Information DTOs

    /// <summary>
    /// Adds Digest and FileVersion and has no FullPath; its static FormatBytes is also used by
    /// AdditionalContentFileInfo.
    /// </summary>
    public class LocalContentFileInfo
    {
        public string Name { get; set; }
        public string RelativePath { get; set; }
        public long SizeBytes { get; set; }
        public string Digest { get; set; }
        public string FileVersion { get; set; }
        public string SizeDisplay { get { return FormatBytes(SizeBytes); } }
        public DateTime LastModifiedUtc { get; set; }

        /// <summary>
        /// Zero and negative sizes both give "0 bytes". Under 1024, the exact integer is shown.
        /// Otherwise the value is divided by 1024 and shown with one decimal, e.g. 1536 gives "1.5
        /// KB" and 1048576 gives "1.0 MB".
        /// </summary>
        public static string FormatBytes(long bytes)
        {
            if (bytes <= 0)
                return "0 bytes";

            string[] sizes = { "bytes", "KB", "MB", "GB", "TB", "PB" };
            int order = 0;
            // Held as a double so each division keeps its fraction; the integer bytes value is
            // only printed when no scaling happened.
            double size = bytes;

            // Scaling stops at PB, so long.MaxValue shows as about "8,192.0 PB".
            while (size >= 1024 && order < sizes.Length - 1)
            {
                order++;
                // Example: 5368709120 bytes becomes 5242880 KB, then 5120 MB, then 5 GB, and the
                // loop stops because 5 is below 1024, giving "5.0 GB". 1048575 stops at about
                // 1023.999 KB, which N1 rounds to "1,024.0 KB".
                size = size / 1024;
            }

            // N1 follows the current culture, so the decimal and group separators vary by server
            // locale.
            return order == 0 ? $"{bytes} {sizes[order]}" : $"{size:N1} {sizes[order]}";
        }
    }

    #endregion

    #region List DTOs

    public class LocalContentListResponse
    {
        public string RepositoryPath { get; set; }
        public long TotalBytes { get; set; }
        public long AvailableBytes { get; set; }
        public List<LocalContentFileInfo> Files { get; set; } = new List<LocalContentFileInfo>();
    }

    /// <summary>
    /// ExactMatchExists is its own flag, not derived from Matches, so the sender must keep the two
    /// consistent.
    /// </summary>
    public class LocalContentMatchResponse
    {
        public string FileName { get; set; }
        public bool ExactMatchExists { get; set; }
        public List<LocalContentFileInfo> Matches { get; set; } = new List<LocalContentFileInfo>();
    }

    #endregion

    #region Space and Upload DTOs

    /// <summary>
    /// Same fields as AdditionalContentSpaceResponse, and HasSufficientSpace is likewise not
    /// computed.
    /// </summary>
    public class LocalContentSpaceResponse
    {
        public long TotalBytes { get; set; }
        public long AvailableBytes { get; set; }
        public long RequiredBytes { get; set; }
        public bool HasSufficientSpace { get; set; }
    }

    /// <summary>
    /// Unlike AdditionalContentUploadResponse, carries no FullPath or RootFolderPath, only the file
    /// name and its LocalContentFileInfo.
    /// </summary>
    public class LocalContentUploadResponse
    {
        public bool Success { get; set; }
        public string FileName { get; set; }
        public string Message { get; set; }
        public LocalContentFileInfo File { get; set; }
    }

    public class LocalContentDeleteResponse
    {
        public bool Success { get; set; }
        public string RelativePath { get; set; }
        public string Message { get; set; }
    }

    #endregion
}
