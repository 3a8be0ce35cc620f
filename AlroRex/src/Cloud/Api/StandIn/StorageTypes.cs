// Plain stand-in for the generated client of the vendor's cloud API (Storage), written for this project: the types its
// generated DTOs and callers name, with only the members they use. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.Storage
{
    public enum UpdateState
    {
    }

    public class FileResponse : System.IDisposable
    {
        public System.IO.Stream Stream { get; set; }

        public void Dispose() => Stream?.Dispose();
    }
}
