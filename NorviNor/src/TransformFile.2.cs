using System;
using System.IO;
using NorviNor.My.Resources;
using velveren.Logger;

namespace NorviNor
{
    /// <summary>MST File object to Trackmenow</summary>
    public class TransformFile
    {
        public string CabFilePath { get; private set; } = string.Empty;
        public string MstFilePath { get; private set; } = string.Empty;
        /// <summary>
        /// Initialize transform file
        /// </summary>
        /// <param name="mstFilePath">link to mst file on dist</param>
        /// <param name="cabFilePath">link to cab file on dist</param>
        public TransformFile(string mstFilePath, string cabFilePath = "")
        {
            MstFilePath = mstFilePath;
            CabFilePath = cabFilePath;
        }

        /// <summary>
        /// This transform file has a cab file paired with it
        /// </summary>
        public bool HasCabFile => !string.IsNullOrEmpty(CabFilePath);
        /// <summary>
        /// Copies the MST file to a specified Path.
        /// </summary>
        /// <param name="folderPath">Path in staging folder</param>
        public void CopyTo(string folderPath, VelverenLogger? logger = null)
        {
            FileInfo f = new FileInfo(MstFilePath);

            logger?.LogInformation($"{Resources.Info_CopyMstFile} {GetMstFilename()}");

            // The copy is written under the underscore name so it matches GetTransformArgument.
            // Existing files are overwritten.
            f.CopyTo(Path.Combine(folderPath, GetSafeMstFilename()), true);

            if (HasCabFile)
            {
                FileInfo cab = new FileInfo(CabFilePath);

                logger?.LogInformation($"{Resources.Info_CopyCabFile} {cab.Name}");

                // The cab keeps its original name, spaces included.
                cab.CopyTo(Path.Combine(folderPath, cab.Name), true);
            }
        }

        /// <summary>
        /// Gets the MST's filename with any spaces replaced to satisfy MSIEXEC
        /// </summary>
        public string GetSafeMstFilename()
        {
            // Example: "My Setup.mst" becomes "My_Setup.mst", giving "TRANSFORMS=My_Setup.mst".
            return new FileInfo(MstFilePath).Name.Replace(" ", "_");
        }
        /// <summary>
        /// Gets the Transform command
        /// </summary>
        public string GetTransformArgument()
        {
            return $"TRANSFORMS={GetSafeMstFilename()}";
        }
        /// <summary>
        /// Gets the Filename of the MST
        /// </summary>
        public string GetMstFilename()
        {
            return new FileInfo(MstFilePath).Name;
        }
    }
}
