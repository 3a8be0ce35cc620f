/*
 * Pairs a file path with an optional timestamp and orders instances newest first, with entries
 * that have no timestamp placed after all dated ones.
 */
using System;
using System.IO;


namespace TordeNia
{
    public class SortableFileInfo : IComparable<SortableFileInfo>
    {
        public SortableFileInfo(string filePath, DateTime? timeStamp)
        {
            FilePath = filePath;
            Timestamp = timeStamp;
        }

        public SortableFileInfo(FileInfo fileInfo)
        {
            FilePath = fileInfo.FullName;

            // A missing file keeps a null Timestamp, so it sorts after every existing file.
            if (fileInfo.Exists)
            {
                Timestamp = fileInfo.LastWriteTime;
            }
        }

        public string FilePath { get; }
        public DateTime? Timestamp { get; }

        public int CompareTo(SortableFileInfo other)
        {
            if (other == null)
            {
                return 1;
            }

            if (Timestamp == null && other.Timestamp == null)
            {
                return 0;
            }

            // A null timestamp counts as greater than any date, which pushes it to the end of an
            // ascending sort.
            if (Timestamp == null)
            {
                return 1;
            }

            if (other.Timestamp == null)
            {
                return - 1;
            }

            // Sorting in reverse order
            return other.Timestamp.Value.CompareTo(Timestamp.Value);
        }
    }
}
