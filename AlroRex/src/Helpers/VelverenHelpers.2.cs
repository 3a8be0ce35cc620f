/*
 * Helpers for hashing files, checking catalog URLs, finding nodes in the product tree and showing
 * settings warnings. GetFileHashAsync runs each attempt through a static retry policy. Each
 * attempt opens the file and passes the stream to CalculateFileHashesAsync, which reads it once
 * for both SHA1 and SHA256 before the digests are encoded.
 */
using AlroRex.UI.Forms;
using PelbeFen;
using static PelbeFen.Enums;
using TordeNia;
using SoltaTo;
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.ServiceProcess;
using System.IO;
using System.Security.Principal;
using System.Windows.Forms;
using AlroRex.Services;
using static AlroRex.Services.LicenseService;
using Newtonsoft.Json;
using Microsoft.UpdateServices.Administration;
using System.Web.Http;
using System.Threading;
using System.Collections.Concurrent;
using Polly;
using Polly.Retry;
using TallaLin.Helpers;
using HashAlgorithm = PelbeFen.Enums.HashAlgorithm;

namespace AlroRex.Helpers
{
    public static class VelverenHelpers
    {
        /// <summary>
        /// Counts retries after the first attempt, so a file that keeps raising IOException is
        /// tried six times before the exception propagates.
        /// </summary>
        private const int MaxRetryAttempts = 5;
        private const int RetryBackOffMs = 200;
        private const int BufferSize = 131072; // 128KB

        /// <summary>
        /// Computes the SHA1, SHA256 and Base64 SHA1 hashes of a file, retrying on I/O errors.
        /// </summary>
        public static async Task<Dictionary<HashAlgorithm, string>> GetFileHashAsync(string filePath, CancellationToken cancellationToken) {
            // The stream is opened inside the delegate so every retry reopens the file. A file
            // held open for writing elsewhere fails with IOException under FileShare.Read and is
            // retried.
            return await _hashRetryPolicy.ExecuteAsync(async (ct) => {
                using var stream = new FileStream(
                    filePath,
                    FileMode.Open,
                    FileAccess.Read,
                    FileShare.Read,
                    4096,
                    useAsync: true);
                var (sha1Bytes, sha256Bytes) = await CalculateFileHashesAsync(stream, ct).ConfigureAwait(false);

                // BitConverter gives uppercase pairs joined by dashes, e.g. {0xAB, 0x01} gives
                // "AB-01", which becomes "ab01".
                string sha1Hex = BitConverter.ToString(sha1Bytes).Replace("-", string.Empty).ToLowerInvariant();
                string sha256Hex = BitConverter.ToString(sha256Bytes).Replace("-", string.Empty).ToLowerInvariant();
                // Encodes the raw 20-byte SHA1 digest, not the hex text, giving 28 characters.
                string base64Hex = Convert.ToBase64String(sha1Bytes);

                return new Dictionary<HashAlgorithm, string> {
                    { HashAlgorithm.SHA256, sha256Hex },
                    { HashAlgorithm.SHA1, sha1Hex },
                    { HashAlgorithm.Base64SHA1, base64Hex }
                };
            }, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Rewinds first, so the stream must be seekable. Each chunk feeds both hashes, so the data
        /// is read once.
        /// </summary>
        private static async Task<(byte[] sha1Buf, byte[] sha256Buf)> CalculateFileHashesAsync(Stream stream, CancellationToken cancellationToken) {
            stream.Position = 0;
            using var sha1Hash = IncrementalHash.CreateHash(System.Security.Cryptography.HashAlgorithmName.SHA1);
            using var sha256Hash = IncrementalHash.CreateHash(System.Security.Cryptography.HashAlgorithmName.SHA256);

            byte[] readBuffer = System.Buffers.ArrayPool<byte>.Shared.Rent(BufferSize);
            try {
                int bytesRead;
                while ((bytesRead = await stream.ReadAsync(readBuffer, 0, readBuffer.Length, cancellationToken)) > 0) {
                    sha1Hash.AppendData(readBuffer, 0, bytesRead);
                    sha256Hash.AppendData(readBuffer, 0, bytesRead);
                }
                return (sha1Hash.GetHashAndReset(), sha256Hash.GetHashAndReset());
            } finally {
                System.Buffers.ArrayPool<byte>.Shared.Return(readBuffer);
            }
        }

        /// <summary>
        /// Returns false for null or blank input. Otherwise it is true only when a known prefix
        /// matches, ignoring case, and is followed by exactly 20 characters that pass the license
        /// key format check.
        /// </summary>
        public static bool IsCatalogURL(string catalogUrl) {
            if (String.IsNullOrWhiteSpace(catalogUrl)) return false;

            var urls = new[] {
                "https://catalog.example/scupcatalog/apis/subscriber_download.php?id=",
                "https://api.catalog.example/subscriber_download.php?id=",
                "https://us-staging-api.catalog-dev.example/subscriber_download.php?id="
            };

            foreach (string url in urls) {
                // The first prefix that matches with the right total length decides the result. A
                // prefix match with the wrong length falls through to the next prefix.
                if (catalogUrl.StartsWith(url, StringComparison.InvariantCultureIgnoreCase) && catalogUrl.Length == url.Length + 20) {
                    var candidate = catalogUrl.Substring(url.Length, 20);
                    return TordeNia.Licensing.License.IsLicenseKeyWellformed(candidate);
                }
            }

            return false;
        }

        /// <summary>
        /// Waits grow as 200 × 2^(attempt−1) ms: 200, 400, 800, 1600, then 3200 ms. Only
        /// IOException is retried, so cancellation and other errors surface at once.
        /// </summary>
        private static readonly AsyncRetryPolicy _hashRetryPolicy = Policy
            .Handle<IOException>()
            .WaitAndRetryAsync(
                MaxRetryAttempts,
                attempt => TimeSpan.FromMilliseconds(RetryBackOffMs * Math.Pow(2, attempt - 1))
            );
    }


    public class TreeviewHelper
    {
        public const string AllRallaTixProductsNodeText = "All Products (Right-Click for Customization Options)";
        public const string AllCustomProductNodeText = "All Custom Products";
        public const string NoCustomProductNodeText = "All Custom Products (No custom products found)";
        public const string DisconnectedCustomProductNodeText = "All Custom Products (No cloud connection)";

        /// <summary>
        /// Searches descendants depth first and ignores the node's own Checked state. It stops at
        /// the first checked descendant.
        /// </summary>
        public static bool HasCheckedChildNodes(TreeNode node) {
            if (node == null || node.Nodes.Count == 0)
                return false;

            foreach (TreeNode childNode in node.Nodes) {
                if (childNode.Checked || HasCheckedChildNodes(childNode))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Matches by prefix because the no-products and no-connection labels both begin with
        /// AllCustomProductNodeText. Only top-level nodes are searched.
        /// </summary>
        public static TreeNode GetCustomProductsNode(TristateTreeview trv) {
            foreach (TreeNode node in trv.Nodes) {
                if (node.Text.StartsWith(AllCustomProductNodeText))
                    return node;
            }
            return null;
        }

        public static TreeNode GetRallaTixProductsNode(TristateTreeview trv) {
            foreach (TreeNode node in trv.Nodes) {
                if (node.Text == AllRallaTixProductsNodeText) return node;
            }
            return null;
        }

        public static TreeNode GetRallaTixProductsNode(List<TreeNode> trv) {
            foreach (TreeNode node in trv) {
                if (node.Text == AllRallaTixProductsNodeText) return node;
            }
            return null;
        }
    }

    public class UIHelper
    {
        /// <summary>
        /// Appends one bullet per item after the prefix, each preceded by a blank line and ending
        /// with its tab name in brackets, with underscores shown as spaces. The OK/Cancel result is
        /// returned as is.
        /// </summary>
        public static Enums.MessageDialogResult DisplayWarningMessage(MisconfiguredItemCollection misconfiguredItems, AlroRex.UI.Services.IMessageDialogService messageDialogService, string messagePreFix) {
            string misconfigurationString = messagePreFix;

            foreach (MisconfiguredItem item in misconfiguredItems) {
                misconfigurationString += "\r\n\r\n" + "• " + item.Text + " [" + item.Tab.ToString().Replace("_", " ") + "]";
            }

            return messageDialogService.Show(misconfigurationString, "Please, review your settings…", Enums.MessageDialogButton.OKCancel);
        }
    }
}
