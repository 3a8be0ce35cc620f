// Stand-in written for this project for the WiX DTF cabinet library (Microsoft.Deployment.Compression.Cab);
// not the vendor's code. One file listed in a cabinet, as CabInfo.GetFiles() reads it.
namespace Microsoft.Deployment.Compression.Cab
{
    public class CabFileInfo
    {
        internal CabFileInfo(string internalName, int folder, long offset, long length)
        {
            int slash = internalName.LastIndexOf('\\');
            InternalName = internalName;
            Path = slash < 0 ? string.Empty : internalName.Substring(0, slash);
            Name = internalName.Substring(slash + 1);
            Folder = folder;
            Offset = offset;
            Length = length;
        }

        /// <summary>The file's name, without the folder inside the cabinet.</summary>
        public string Name { get; }

        /// <summary>The folder inside the cabinet, backslash-separated; empty at its root.</summary>
        public string Path { get; }

        internal string InternalName { get; }

        /// <summary>The cabinet folder (CFFOLDER) that holds the bytes, their offset in its uncompressed data, and their count.</summary>
        internal int Folder { get; }

        internal long Offset { get; }

        internal long Length { get; }
    }
}
