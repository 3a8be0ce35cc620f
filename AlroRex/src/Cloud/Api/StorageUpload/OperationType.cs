/*
 * Kinds of upload operation; Unknown, listed first, is the zero default.
 */
namespace AlroRex.Cloud.Api.StorageUpload
{
    public enum OperationType
    {
        Unknown,
        Create,
        Edit,
        AddVersion
    }
}
