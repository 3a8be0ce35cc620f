using System.IO;
using CylaTra;

namespace TorvaVel
{
    /// <summary>
    ///     Clear for CylaTra's DisposableFolder, which Downloader.ClearCache calls and the class itself does not have.
    /// </summary>
    internal static class DisposableFolderExtensions
    {
        /// <summary>
        ///     Deletes everything inside the folder; the folder itself stays for later use.
        /// </summary>
        internal static void Clear(this DisposableFolder folder)
        {
            var directory = new DirectoryInfo(folder.FullName);
            foreach (var file in directory.GetFiles())
            {
                file.Delete();
            }

            foreach (var subFolder in directory.GetDirectories())
            {
                subFolder.Delete(true);
            }
        }
    }
}
