/*
 * Identifies an image format from its leading bytes and can check that a file extension agrees
 * with it. The stream overload reads up to SignatureLength bytes, restores the stream position,
 * and passes the bytes to the array overload. The array overload calls TryDetectFormat and then
 * ExtensionMatchesFormat. PNG, JPEG, GIF, BMP and ICO are recognised.
 */
using System;
using System.IO;

namespace AlroRex.Imaging
{
    public static class ImageSignatureValidator
    {
        /// <summary>
        /// Equals the longest signature checked, the PNG one, so reading this many bytes is enough
        /// for every format.
        /// </summary>
        public const int SignatureLength = 8;

        public static bool IsSupportedImage(byte[] header, string extension, out string detectedFormat)
        {
            detectedFormat = null;
            if (header == null || header.Length == 0)
            {
                return false;
            }

            if (!TryDetectFormat(header, out detectedFormat))
            {
                return false;
            }

            // A null or empty extension skips the extension check, so any detected format is
            // accepted.
            if (string.IsNullOrEmpty(extension))
            {
                return true;
            }

            return ExtensionMatchesFormat(extension, detectedFormat);
        }

        public static bool IsSupportedImage(Stream stream, string extension, out string detectedFormat)
        {
            detectedFormat = null;
            // Seeking is required because the original position is put back after the header is
            // read.
            if (stream == null || !stream.CanRead || !stream.CanSeek)
            {
                return false;
            }

            var originalPosition = stream.Position;
            try
            {
                var header = new byte[SignatureLength];
                // A single Read may return fewer bytes than requested. The header is trimmed so
                // only bytes actually read are compared. For example, a 3-byte stream yields a
                // 3-byte header: the JPEG and BMP checks can still match, while longer signatures
                // fail the length check.
                var bytesRead = stream.Read(header, 0, header.Length);
                if (bytesRead < header.Length)
                {
                    Array.Resize(ref header, bytesRead);
                }

                return IsSupportedImage(header, extension, out detectedFormat);
            }
            finally
            {
                // Runs even when reading throws, so callers find the stream where they left it.
                stream.Position = originalPosition;
            }
        }

        public static bool TryDetectFormat(byte[] header, out string format)
        {
            format = null;
            if (header == null)
            {
                return false;
            }

            // Signatures are checked in sequence and the first match sets the format.
            if (StartsWith(header, 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A))
            {
                format = "PNG";
                return true;
            }

            if (StartsWith(header, 0xFF, 0xD8, 0xFF))
            {
                format = "JPEG";
                return true;
            }

            if (StartsWith(header, 0x47, 0x49, 0x46, 0x38))
            {
                format = "GIF";
                return true;
            }

            if (StartsWith(header, 0x42, 0x4D))
            {
                format = "BMP";
                return true;
            }

            if (StartsWith(header, 0x00, 0x00, 0x01, 0x00))
            {
                format = "ICO";
                return true;
            }

            return false;
        }

        private static bool ExtensionMatchesFormat(string extension, string format)
        {
            // Leading dots are stripped and case is ignored, so ".JPEG" becomes "jpeg" and matches
            // JPEG.
            var normalized = extension.TrimStart('.').ToLowerInvariant();
            switch (format)
            {
                case "PNG":
                    return normalized == "png";
                case "JPEG":
                    return normalized == "jpg" || normalized == "jpeg";
                case "GIF":
                    return normalized == "gif";
                case "BMP":
                    return normalized == "bmp";
                case "ICO":
                    return normalized == "ico";
                default:
                    return false;
            }
        }

        private static bool StartsWith(byte[] header, params byte[] signature)
        {
            // A header shorter than the signature counts as a mismatch rather than indexing past
            // its end.
            if (header.Length < signature.Length)
            {
                return false;
            }

            for (var i = 0; i < signature.Length; i++)
            {
                if (header[i] != signature[i])
                {
                    return false;
                }
            }

            return true;
        }
    }
}
