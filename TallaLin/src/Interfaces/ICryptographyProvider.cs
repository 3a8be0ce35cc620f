/*
 * Contract for computing a digest string from a named file.
 */
namespace TallaLin.Interfaces
{
    public interface ICryptographyProvider
    {
        string GetDigest(string filename);
    }
}
