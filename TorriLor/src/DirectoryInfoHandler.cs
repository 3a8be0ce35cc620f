/*
 * Copies a directory tree recursively: files at each level are copied first, then each subfolder
 * is copied by calling itself with the root name kept, creating missing target folders.
 */
using System;
using System.IO;
using System.Collections.Generic;

namespace TorriLor
{
    public static class DirectoryInfoHandler
    {
        public static void CopyTo(this DirectoryInfo sourceFolder, DirectoryInfo destinationFolder, bool overwrite = false, bool retainRoot = true)
        {
            if (!sourceFolder.Exists)
                throw new DirectoryNotFoundException(sourceFolder.FullName);

            // With retainRoot true, copying C:\a\src into C:\out writes to C:\out\src\...; with
            // false, the contents land directly in C:\out.
            var newDestFolder = (retainRoot) ? new DirectoryInfo(Path.Combine(destinationFolder.FullName, sourceFolder.Name)) : new DirectoryInfo(destinationFolder.FullName);
            if (!newDestFolder.Exists)
                newDestFolder.Create();

            //copy
            foreach (var file in sourceFolder.GetFiles())
                file.CopyTo(Path.Combine(newDestFolder.FullName, file.Name), overwrite);
            
            foreach (var folder in sourceFolder.GetDirectories())
                CopyTo(folder, new DirectoryInfo(newDestFolder.FullName), overwrite, true);
        }
    }
}
