using System.IO;

namespace AlroRex.Net
{
  /// <summary>
  /// A null object pattern class that represents an empty local content manager. It can be used when no local content manager is configured. It does not do anything. 
  /// </summary>
  public class NullLocalContentManager : LocalContentManagerBase, ILocalContentManager
  {
    /// <summary>
    /// Always false, so callers never treat the local repository as the first source when none is
    /// configured.
    /// </summary>
    public bool IsPrimarySource => false;
    public FileInfo RetrieveFile(string filename, string expectedDigest)
    {
      return null;
    }

    public FileInfo RetrieveFile(PayloadFile fileToRetrieve)
    {
      return null;
    }

    public void DeleteUsedFiles()
    {
      
    }

    public void MarkForDeletion(string filePath)
    {
      
    }

    /// <summary>
    /// Empty instead of a path, so callers can use it without a null check.
    /// </summary>
    public string RootPath => string.Empty;
    public int UsedFilesCount => 0;

    public void ConfigureLocalContentManager()
    {
      // nothing to do
    }
  }
}
