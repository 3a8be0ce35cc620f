/*
 * Holds the per-file data that the chunked upload client turns into request headers and into the
 * JSON bodies of its finalize calls, with one DTO per upload variant. Each DTO copies its fields
 * from a FileUploadMetadata in its constructor and reduces FilePath to its file name. The
 * single-file DTO carries the most fields. HashAlgorithms stands apart as a bag of digest strings
 * keyed by algorithm name.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace AlroRex.Cloud.Api.StorageUpload;

/// <summary>
/// Mutable bag filled by the caller. The two endpoints are resolved against the client's BaseUrl,
/// and FileId must parse as a GUID when the single-file variant is finalized.
/// </summary>
public class FileUploadMetadata
{
    public string DeploymentTypeId { get; set; }
    public string UploadEndpoint { get; set; }
    public string FinalizeEndpoint { get; set; }
    public int RevisionId { get; set; }
    public string FilePath { get; set; }
    public string FileId { get; set; }
    public string Sha1 { get; set; }
    public string Sha256 { get; set; }
    public UpdateFileType FileType { get; set; }
    public OperationType OperationType { get; set; }
    public string ScupDigest { get; set; }
    public long FileSize { get; set; }
}

/// <summary>
/// Fields shared by every finalize body: the SHA-1 value and the bare file name.
/// </summary>
public abstract class FinalizeFileDto
{
    public string Sha1Hash { get; set; }
    public string FileName { get; set; }
}

public class FinalizeSingleFileDto : FinalizeFileDto
{
    public FinalizeSingleFileDto(FileUploadMetadata fileUploadMetadata)
    {
        Sha1Hash = fileUploadMetadata.Sha1;
        FileName = Path.GetFileName(fileUploadMetadata.FilePath);
        FileType = fileUploadMetadata.FileType;
        OperationType = fileUploadMetadata.OperationType;
        RevisionId = fileUploadMetadata.RevisionId;
        ScupDigest = fileUploadMetadata.ScupDigest;
        // Guid.Parse throws FormatException for a FileId that is not a GUID, whereas the multi and
        // additional DTOs keep FileId as a plain string.
        UpdateId = Guid.Parse(fileUploadMetadata.FileId);
        Sha256Hash = fileUploadMetadata.Sha256;
    }

    public UpdateFileType FileType { get; set; }
    public string Sha256Hash { get; set; }
    public string ScupDigest { get; set; }
    public Guid UpdateId { get; set; }
    public int RevisionId { get; set; }
    public OperationType OperationType { get; set; }
}

/// <summary>
/// Besides the shared fields, this carries only FileId and FileSize, the same shape as
/// FinalizeAdditionalFileDto.
/// </summary>
public class FinalizeMultiFileDto : FinalizeFileDto
{
    public FinalizeMultiFileDto(FileUploadMetadata fileUploadMetadata)
    {
        Sha1Hash = fileUploadMetadata.Sha1;
        FileName = Path.GetFileName(fileUploadMetadata.FilePath);
        FileId = fileUploadMetadata.FileId;
        FileSize = fileUploadMetadata.FileSize;
    }
    public string FileId { get; set; }
    public long FileSize { get; set; }
}

public class FinalizeAdditionalFileDto : FinalizeFileDto
{
    public FinalizeAdditionalFileDto(FileUploadMetadata fileUploadMetadata)
    {
        Sha1Hash = fileUploadMetadata.Sha1;
        FileName = Path.GetFileName(fileUploadMetadata.FilePath);
        FileId = fileUploadMetadata.FileId;
        FileSize = fileUploadMetadata.FileSize;
    }
    public string FileId { get; set; }
    public long FileSize { get; set; }
}

/// <summary>
/// Holds one string per digest name; no values are computed or filled in by this class.
/// </summary>
public class HashAlgorithms
{
    public string SHA1 { get; set; }
    public string SHA256 { get; set; }
    public string SHA3_256 { get; set; }
    public string SHA3_384 { get; set; }
    public string SHA3_512 { get; set; }
    public string SHA384 { get; set; }
    public string SHA512 { get; set; }
    public string MD5 { get; set; }
    public string RIPEMD160 { get; set; }
}
