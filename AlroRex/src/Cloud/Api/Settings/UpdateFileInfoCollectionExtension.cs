/*
 * Picks which file in an update's file list to download: the zip entry when one exists, otherwise
 * the installation entry.
 */
using AlroRex.Cloud.Api.Storage;
using AlroRex.Cloud.Api.StorageUpload;
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.Cloud.Api.Settings
{
    public static class UpdateFileInfoCollectionExtension
    {
        /// <summary>
        /// Return zipped update file by default
        /// If not exists, then return installer
        /// </summary>
        public static UpdateFileInfo GetDownloadFileInfo(this ICollection<UpdateFileInfo> source)
        {
            if (source.IsZipped())
            {
                return source.Single(x => x.Type == UpdateFileType.Zip);
            }

            // Single throws if there is no Installation entry or more than one.
            return source.Single(x => x.Type == UpdateFileType.Installation);
        }

        public static bool IsZipped(this ICollection<UpdateFileInfo> source)
        {
            // SingleOrDefault throws if the list holds two or more Zip entries.
            return source.SingleOrDefault(x => x.Type == UpdateFileType.Zip) != null;
        }
    }
}
