using TallaLin.Implementations;
using System;
using System.Collections.Generic;
using System.IO;

namespace AlroRex.Net
{
  public class PayloadFile
  {
    private Uri _source;
    /// <summary>
    /// In case of Archive, it contains a list of files we want to extract (relative to the root of the archive.
    /// </summary>
    public Dictionary<string, string> AdditionalFiles { get; set; }

    /// <summary>
    /// Additionnal download headers
    /// Content-Type: application/octet-stream
    /// Authorization: Bearer {bearerToken}
    /// application/vnd.github+json
    /// </summary>
    public Dictionary<string, string> AdditionalDownloadHeaders { get; set; }
    public bool CacheFile { get; set; }
    public FileInfo DestinationFile { get; set; }
    public string ExpectedDigest { get; set; }
    public DigestAlgorithm ExpectedDigestAlgorithm { get; set; }
    public Guid FileId { get; set; } 
    /// <summary>
    /// Used as a byte count, so it should not be negative.
    /// </summary>
    public int RandomByteCount { get; set; }
    public Uri Source
    {
      get { return this._source; }
#pragma warning disable UF_SWITCH_LIKE_DOCKER
      // The host name is rewritten on every assignment, and a null value throws
      // NullReferenceException.
      set { this._source = new Uri(value.AbsoluteUri.Replace("host.docker.internal", "127.0.0.1")); }
#pragma warning restore UF_SWITCH_LIKE_DOCKER
    }

    public string Title { get; set; }
  }

}
