/*
 * Stores, reads and deletes image files used as tenant icons, in one folder per tenant below a
 * fixed root under the install directory. Uploads sanitize the tenant and file names, check
 * extension, declared size, resolved location and path length, then stream the content to a
 * temporary file, checking its leading bytes and a running size cap, before moving it into place.
 * Reads and deletes take a store-relative path, such as the one an upload returns, through the
 * same containment check. Size and format problems return failure responses, whereas a null
 * stream, invalid names or an escaping or overlong upload path throw.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.Services.Interfaces;
using velveren.Logger.Extensions;
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ILoggerFactory = AlroRex.Factories.ILoggerFactory;

namespace AlroRex.Services
{
    /// <summary>
    /// Stores tenant branding icons under a <c>TenantIcons</c> folder in the
    /// install directory, with one folder per tenant.
    /// </summary>
    public class TenantIconService : ITenantIconService
    {
        /// <summary>
        /// Root of every tenant's icon folder: <c>TenantIcons</c> under the
        /// install directory.
        /// </summary>
        private static readonly string _rootPath = Path.Combine(
            CylaTra.FileSystem.GetInstallDirectory(),
            "TenantIcons");

        /// <summary>
        /// The cap, 10 × 1024 × 1024 = 10,485,760 bytes, applies to the declared upload size, to
        /// bytes counted while writing and to bytes read back; messages show it in whole megabytes
        /// by dividing by 1024 × 1024.
        /// </summary>
        private const long _maxImageBytes = 10 * 1024 * 1024; // 10 MB

        /// <summary>
        /// Longest absolute icon file path accepted for storage. Longer paths
        /// are refused before anything is written.
        /// </summary>
        private const int _maxIconFilePathLength = 259;

        /// <summary>
        /// Lower-case extensions accepted for icons; callers lower-case the input before comparing,
        /// and the list is also joined into user-facing messages.
        /// </summary>
        private static readonly string[] _supportedExtensions =
        {
            ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".ico"
        };

        /// <summary>
        /// Null when no logger factory was given; every log call uses ?. so nothing is logged then.
        /// </summary>
        private readonly velveren.Logger.VelverenLogger _logger;

        public TenantIconService(ILoggerFactory loggerFactory = null)
        {
            _logger = loggerFactory != null
                ? loggerFactory.CreateInstance("TenantIconService")
                : null;
        }

        public async Task<TenantIconUploadResponse> UploadIconAsync(
            string tenantId,
            string fileName,
            Stream content,
            long expectedSizeBytes = 0,
            CancellationToken cancellationToken = default)
        {
            // A null stream throws before any name is looked at; blank or invalid names then throw
            // ArgumentException from the sanitizers.
            if (content == null)
            {
                throw new ArgumentNullException("content");
            }

            // Only the last path segment of each name is kept, so a tenantId of a\b\acme becomes
            // acme and a file name of ..\x.png becomes x.png.
            string safeTenant = SanitizeSegment(tenantId, "tenantId");
            string safeName = SanitizeFileName(fileName);

            // Reject unsupported formats before anything is written.
            if (!IsSupportedImageExtension(safeName))
            {
                return new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = safeName,
                    Message = "'" + safeName + "' is not a supported image. Only "
                              + string.Join(", ", _supportedExtensions)
                              + " files can be used as a tenant icon."
                };
            }

            // A declared size of zero or less means unknown and passes here; the real byte count
            // is still enforced while streaming below.
            if (expectedSizeBytes > _maxImageBytes)
            {
                return new TenantIconUploadResponse
                {
                    Success = false,
                    FileName = safeName,
                    Message = string.Format(
                        "The icon is larger than {0} MB and cannot be uploaded.", _maxImageBytes / (1024 * 1024))
                };
            }

            string tenantDir = Path.Combine(_rootPath, safeTenant);
            string destPath = Path.Combine(tenantDir, safeName);

            // Belt and braces: confirm the resolved path is still inside the
            // store root even though the file name has been sanitised.
            string fullRoot = Path.GetFullPath(_rootPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                              + Path.DirectorySeparatorChar;
            string fullDestPath = Path.GetFullPath(destPath);
            // The root is normalized to end in exactly one separator before the prefix test, so a
            // sibling folder such as TenantIconsOld cannot pass as inside TenantIcons; case is
            // ignored in the comparison.
            if (!fullDestPath.StartsWith(fullRoot, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("Resolved tenant icon path '" + fullDestPath
                    + "' escapes the tenant icon store.");
            }

            // Check before writing anything, so an oversized name gets a clear failure.
            if (fullDestPath.Length > _maxIconFilePathLength)
            {
                // For example, a 270-character target gives 270 − 259 = 11 characters over.
                int charsOver = fullDestPath.Length - _maxIconFilePathLength;
                throw new PathTooLongException(
                    string.Format("Storing '{0}' would create a {1}-character path, {2} character(s) over ",
                                  safeName, fullDestPath.Length, charsOver)
                    + string.Format("the {0}-character Windows limit. Use a shorter file name. Target path: '{1}'.",
                                    _maxIconFilePathLength, fullDestPath));
            }

            // The tenant folder is made on its first upload; CreateDirectory also creates the root
            // if it is missing.
            if (!Directory.Exists(tenantDir))
            {
                _logger?.LogInformation("Creating tenant icon folder [" + tenantDir + "]");
                Directory.CreateDirectory(tenantDir);
            }

            _logger?.LogDebug("Writing uploaded tenant icon to [" + fullDestPath + "]");

            // One 80 KB buffer is reused for every read of the upload stream.
            byte[] buffer = new byte[81920];
            long totalWritten = 0;
            bool signatureChecked = false;

            // The upload is written under a temporary name and only replaces an existing icon of the
            // same name in that tenant folder once it is complete.
            string tempPath = Path.Combine(tenantDir, Path.GetRandomFileName());
            // The try covers writing and the final move, so any exception, including cancellation,
            // removes the temporary file before being rethrown; the early size and signature
            // returns do their own cleanup.
            try
            {
            // FileShare.None keeps other handles off the temporary file while it is being filled.
            using (FileStream fileStream = new FileStream(
                tempPath, FileMode.Create, FileAccess.Write, FileShare.None))
            {
                int read;
                // An empty stream never enters the loop, so no signature check runs and a
                // zero-byte file is moved into place.
                while ((read = await content.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(false)) > 0)
                {
                    // Inspect the first read before anything is kept, so a
                    // payload that does not look like the image its extension
                    // claims is refused rather than staged.
                    if (!signatureChecked)
                    {
                        signatureChecked = true;

                        // Up to the first eight bytes of the first chunk are taken; if that read
                        // returned fewer, the header is that much shorter. Only this first chunk
                        // is checked.
                        byte[] header = new byte[Math.Min(read, 8)];
                        Array.Copy(buffer, header, header.Length);

                        string signatureError;
                        // The validator gets those bytes together with the extension of the
                        // sanitized name, so the contents are judged against the type the name
                        // claims.
                        if (!Imaging.ImageSignatureValidator.IsSupportedImage(
                                header, Path.GetExtension(safeName), out signatureError))
                        {
                            // The stream is closed before deleting because the FileShare.None
                            // handle would otherwise still hold the file; the using block's later
                            // Dispose call does no harm.
                            fileStream.Dispose();
                            TryDeletePartialUpload(tempPath);
                            return new TenantIconUploadResponse
                            {
                                Success = false,
                                FileName = safeName,
                                Message = "'" + safeName + "' is not a valid image file. Its contents do "
                                          + "not match a supported image type ("
                                          + string.Join(", ", _supportedExtensions) + ")."
                            };
                        }
                    }

                    totalWritten += read;
                    // The total is checked before the chunk is written, so the temporary file
                    // never grows past the cap; a 10,485,761-byte stream fails on the chunk that
                    // crosses 10,485,760.
                    if (totalWritten > _maxImageBytes)
                    {
                        fileStream.Dispose();
                        TryDeletePartialUpload(tempPath);
                        return new TenantIconUploadResponse
                        {
                            Success = false,
                            FileName = safeName,
                            Message = string.Format(
                                "The icon is larger than {0} MB and cannot be uploaded.", _maxImageBytes / (1024 * 1024))
                        };
                    }

                    await fileStream.WriteAsync(buffer, 0, read, cancellationToken).ConfigureAwait(false);
                }
            }

                // File.Replace puts the finished temporary file over an existing icon of the same
                // name, keeping no backup, and File.Move handles a first upload; either way the
                // temporary name is gone afterwards.
                if (File.Exists(fullDestPath))
                {
                    File.Replace(tempPath, fullDestPath, null);
                }
                else
                {
                    File.Move(tempPath, fullDestPath);
                }
            }
            catch
            {
                TryDeletePartialUpload(tempPath);
                throw;
            }

            FileInfo info = new FileInfo(fullDestPath);
            // Tenant folder plus file name, the same store-relative form that ReadIconContent and
            // DeleteIcon resolve against the root.
            string relativePath = Path.Combine(safeTenant, info.Name);

            _logger?.LogInformation(string.Format(
                "Stored tenant icon for tenant [{0}] as [{1}] ({2} bytes).", safeTenant, relativePath, info.Length));

            return new TenantIconUploadResponse
            {
                Success = true,
                FileName = info.Name,
                RelativePath = relativePath,
                FullPath = info.FullName,
                Message = "'" + info.Name + "' was stored by the service."
            };
        }

        /// <summary>
        /// Reads an icon into memory for preview. Blank paths, paths that fail resolution and
        /// unsupported extensions fail before any file is opened; after that every exception
        /// becomes a failure response instead of propagating.
        /// </summary>
        public TenantIconImageContentResponse ReadIconContent(string relativePath)
        {
            if (string.IsNullOrWhiteSpace(relativePath))
            {
                return ImageFailure(relativePath, "No path was supplied.");
            }

            string fullPath;
            try
            {
                // Any exception from resolution, whether a rooted path, an escaping path or one
                // Path.GetFullPath rejects, becomes a failure response carrying its message.
                fullPath = ResolveWithinStore(relativePath);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Tenant icon read refused '" + relativePath + "': " + ex.Message);
                return ImageFailure(relativePath, ex.Message);
            }

            // The extension is tested on the resolved path, so one list governs both upload and
            // preview.
            if (!IsSupportedImageExtension(fullPath))
            {
                _logger?.LogWarning("Tenant icon read refused '" + fullPath + "': not a supported image extension.");
                return ImageFailure(relativePath,
                    "'" + relativePath + "' is not a supported image. Only "
                    + string.Join(", ", _supportedExtensions) + " files can be previewed.");
            }

            try
            {
                // FileShare.ReadWrite lets the read go ahead while another handle has the file
                // open for writing.
                using (FileStream fileStream = new FileStream(
                    fullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    long declaredLength = 0;
                    // If Length throws, the value stays 0 and only the cap applied while reading
                    // limits the size.
                    try { declaredLength = fileStream.Length; } catch { }

                    if (declaredLength > _maxImageBytes)
                    {
                        _logger?.LogWarning(string.Format(
                            "Tenant icon read: '{0}' is {1} bytes, larger than the {2} byte cap.",
                            fullPath, declaredLength, _maxImageBytes));
                        return ImageFailure(relativePath,
                            string.Format("'{0}' is larger than {1} MB and cannot be previewed.", relativePath, _maxImageBytes / (1024 * 1024)));
                    }

                    // Read defensively rather than trusting the length: the
                    // content is capped while reading as well.
                    using (MemoryStream buffered = new MemoryStream())
                    {
                        byte[] chunk = new byte[81920];
                        int read;
                        long total = 0;

                        // The cap is applied again here because, with writers allowed, the file
                        // can grow after Length was read.
                        while ((read = fileStream.Read(chunk, 0, chunk.Length)) > 0)
                        {
                            total += read;
                            if (total > _maxImageBytes)
                            {
                                _logger?.LogWarning(string.Format(
                                    "Tenant icon read: '{0}' exceeded the {1} byte cap while reading.",
                                    fullPath, _maxImageBytes));
                                return ImageFailure(relativePath,
                                    string.Format("'{0}' is larger than {1} MB and cannot be previewed.", relativePath, _maxImageBytes / (1024 * 1024)));
                            }

                            buffered.Write(chunk, 0, read);
                        }

                        byte[] content = buffered.ToArray();
                        // The content type comes from the extension alone, not from the bytes
                        // read.
                        string contentType = GetImageContentType(fullPath);

                        _logger?.LogDebug(string.Format(
                            "Tenant icon read: returned {0} byte(s) of '{1}' as {2}.",
                            content.Length, fullPath, contentType));

                        return new TenantIconImageContentResponse
                        {
                            RelativePath = relativePath,
                            Success = true,
                            Content = content,
                            ContentType = contentType,
                            Message = "'" + relativePath + "' was read by the service."
                        };
                    }
                }
            }
            catch (FileNotFoundException)
            {
                // FileNotFoundException and DirectoryNotFoundException derive from IOException, so
                // they must be caught before the general IOException handler to get the not-found
                // message.
                _logger?.LogDebug("Tenant icon read: '" + fullPath + "' does not exist.");
                return ImageFailure(relativePath, "The service cannot find the tenant icon '" + relativePath + "'.");
            }
            catch (DirectoryNotFoundException)
            {
                _logger?.LogDebug("Tenant icon read: the folder for '" + fullPath + "' does not exist.");
                return ImageFailure(relativePath, "The service cannot find the tenant icon '" + relativePath + "'.");
            }
            catch (UnauthorizedAccessException ex)
            {
                // Access denied is reported on its own so a caller can tell a missing icon from an
                // unreadable one.
                _logger?.LogWarning("Tenant icon read: '" + fullPath + "' exists but the service account cannot read it: " + ex.Message);
                return ImageFailure(relativePath, "The service found '" + relativePath + "' but the service account cannot read it.");
            }
            catch (IOException ex)
            {
                _logger?.LogWarning("Tenant icon read: '" + fullPath + "' could not be opened: " + ex.Message);
                return ImageFailure(relativePath, "The service could not open '" + relativePath + "': " + ex.Message);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Tenant icon read failed for '" + fullPath + "': " + ex.Message);
                return ImageFailure(relativePath, "The service could not read '" + relativePath + "': " + ex.Message);
            }
        }

        /// <summary>
        /// A blank path and a file that is not there both report success; only a path that fails
        /// resolution or an error while deleting reports failure.
        /// </summary>
        public TenantIconDeleteResponse DeleteIcon(string relativePath)
        {
            if (string.IsNullOrWhiteSpace(relativePath))
            {
                return new TenantIconDeleteResponse
                {
                    Success = true,
                    RelativePath = relativePath,
                    Message = "No path was supplied; nothing to delete."
                };
            }

            string fullPath;
            try
            {
                fullPath = ResolveWithinStore(relativePath);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Tenant icon delete refused '" + relativePath + "': " + ex.Message);
                return new TenantIconDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = ex.Message
                };
            }

            try
            {
                if (File.Exists(fullPath))
                {
                    File.Delete(fullPath);
                    _logger?.LogInformation("Deleted tenant icon [" + relativePath + "].");
                }

                return new TenantIconDeleteResponse
                {
                    Success = true,
                    RelativePath = relativePath,
                    Message = "Tenant icon removed."
                };
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Tenant icon delete failed for '" + fullPath + "': " + ex.Message);
                return new TenantIconDeleteResponse
                {
                    Success = false,
                    RelativePath = relativePath,
                    Message = "The service could not delete '" + relativePath + "': " + ex.Message
                };
            }
        }

        /// <summary>
        /// Resolves a store-relative path and proves it stays inside the store.
        ///
        /// Mirrors the containment check in <see cref="UploadIconAsync"/>: a
        /// <c>relativePath</c> such as <c>..\..\Windows\win.ini</c> still passes
        /// <c>Path.Combine</c> unchallenged, so the resolved path has to be
        /// measured against the store root rather than trusted.
        /// </summary>
        private static string ResolveWithinStore(string relativePath)
        {
            // Rooted paths are refused because Path.Combine drops the root when its second
            // argument is rooted, so C:\x or \x would point outside the store without any ..
            // segment.
            if (Path.IsPathRooted(relativePath))
            {
                throw new InvalidOperationException("'" + relativePath + "' must be a path relative to the tenant icon store.");
            }

            string requested = Path.Combine(_rootPath, relativePath);
            string fullRoot = Path.GetFullPath(_rootPath)
                                  .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                              + Path.DirectorySeparatorChar;
            // GetFullPath folds away . and .. segments, so acme\..\..\x.png resolves beside the
            // store root and fails the prefix test; a path of . resolves to the root itself, which
            // lacks the trailing separator and fails too.
            string resolved = Path.GetFullPath(requested);

            if (!resolved.StartsWith(fullRoot, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("Resolved tenant icon path '" + resolved
                    + "' escapes the tenant icon store.");
            }

            return resolved;
        }

        /// <summary>
        /// Strips directory components off a caller-supplied segment so it can
        /// never escape the tenant icon store.
        /// </summary>
        private static string SanitizeSegment(string value, string parameterName)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new ArgumentException("A " + parameterName + " is required.", parameterName);
            }

            // Path.GetFileName drops everything up to the last separator; input ending in a
            // separator, such as acme\, gives an empty string and is rejected, as are . and ..,
            // which would point at the root or above it.
            string safe = Path.GetFileName(value);
            if (string.IsNullOrWhiteSpace(safe) || safe == "." || safe == ".."
                || safe.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                throw new ArgumentException("The " + parameterName + " '" + value + "' is not valid.", parameterName);
            }

            return safe;
        }

        /// <summary>
        /// Works like SanitizeSegment but does not single out . and ..; such names have no
        /// supported extension, so the upload refuses them at the extension check.
        /// </summary>
        private static string SanitizeFileName(string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName))
            {
                throw new ArgumentException("A file name is required.", "fileName");
            }

            string safe = Path.GetFileName(fileName);
            if (string.IsNullOrWhiteSpace(safe) || safe.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                throw new ArgumentException("The file name '" + fileName + "' is not valid.", "fileName");
            }

            return safe;
        }

        /// <summary>
        /// Builds a failure response with no content or content type set.
        /// </summary>
        private static TenantIconImageContentResponse ImageFailure(string relativePath, string message)
        {
            return new TenantIconImageContentResponse
            {
                RelativePath = relativePath,
                Success = false,
                Message = message
            };
        }

        /// <summary>
        /// Removes a partially written upload after a size or signature failure,
        /// so the store never holds a file that fails its own format checks.
        /// </summary>
        private void TryDeletePartialUpload(string fullPath)
        {
            // Errors here are logged and swallowed so cleanup never replaces the failure response
            // or the exception that led to it.
            try
            {
                if (File.Exists(fullPath))
                {
                    File.Delete(fullPath);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Could not delete the partial tenant icon upload '" + fullPath + "': " + ex.Message);
            }
        }

        private static bool IsSupportedImageExtension(string filePath)
        {
            // Lower-casing makes the check case-insensitive, so LOGO.PNG passes; a name with no
            // extension gives an empty string and fails.
            string ext = Path.GetExtension(filePath)?.ToLowerInvariant();
            return !string.IsNullOrEmpty(ext) && _supportedExtensions.Contains(ext);
        }

        private static string GetImageContentType(string filePath)
        {
            // Maps the same extensions as the supported list to MIME types; anything else falls
            // back to application/octet-stream.
            string ext = Path.GetExtension(filePath)?.ToLowerInvariant();
            switch (ext)
            {
                case ".png":  return "image/png";
                case ".jpg":
                case ".jpeg": return "image/jpeg";
                case ".bmp":  return "image/bmp";
                case ".gif":  return "image/gif";
                case ".ico":  return "image/x-icon";
                default:      return "application/octet-stream";
            }
        }
    }
}
