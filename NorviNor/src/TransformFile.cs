/*
 * Represents an MST transform file, with an optional CAB file. It copies the files into a folder
 * and builds the matching TRANSFORMS= argument. The MST is copied under a name with spaces
 * replaced by underscores, and that same name is used in the argument.
 */
using System;
using System.IO;
using NorviNor.My.Resources;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor
{
    public class TransformFile
    {
        public string CabFilePath { get; private set; } = string.Empty;
        public string MstFilePath { get; private set; } = string.Empty;

        /// <summary>
        /// An empty cabFilePath means the transform has no CAB file.
        /// </summary>
        public TransformFile(string mstFilePath, string cabFilePath = "")
        {
            MstFilePath = mstFilePath;
            CabFilePath = cabFilePath;
        }

        public bool HasCabFile
        {
            get
            {
                // HasCabFile is false for both a null and an empty path.
                return !String.IsNullOrEmpty(this.CabFilePath);
            }
        }

        public void CopyTo(string folderPath, VelverenLogger logger = null)
        {
            var mstFileInfo = new FileInfo(this.MstFilePath);
            logger?.LogInformation(Resources.Info_CopyMstFile + " " + this.GetMstFilename());
            // The MST is copied under its safe name and overwrites any existing file. The CAB file
            // keeps its original name.
            mstFileInfo.CopyTo(Path.Combine(folderPath, GetSafeMstFilename()), true);

            if (this.HasCabFile)
            {
                var cabFileInfo = new FileInfo(this.CabFilePath);
                logger?.LogInformation(Resources.Info_CopyCabFile + " " + cabFileInfo.Name);
                cabFileInfo.CopyTo(Path.Combine(folderPath, cabFileInfo.Name), true);
            }
        }

        public string GetSafeMstFilename()
        {
            // For example, "My App.mst" becomes "My_App.mst". Only spaces are replaced.
            return new FileInfo(this.MstFilePath).Name.Replace(" ", "_");
        }

        public string GetTransformArgument()
        {
            // This gives "TRANSFORMS=My_App.mst", which matches the file name that CopyTo writes.
            return "TRANSFORMS=" + this.GetSafeMstFilename();
        }

        public string GetMstFilename()
        {
            return new FileInfo(this.MstFilePath).Name;
        }
    }
}
