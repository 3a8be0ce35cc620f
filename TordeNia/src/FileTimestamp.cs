/*
 * Records a file's name, timestamp and hash, with flags for whether it changed and whether it was
 * used last.
 */
using System;

#pragma warning disable CS1591

namespace TordeNia
{
  public class FileTimestamp
  {
    public string FileName { get; set; }

    public DateTime TimeStamp { get; set; }

    public string Hash { get; set; }

    public bool HasChanged { get; set; }

    public bool UsedLast { get; set; }
}
#pragma warning restore
}
