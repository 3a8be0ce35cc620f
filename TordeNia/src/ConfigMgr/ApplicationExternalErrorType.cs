using LiteDB;
using PelbeFen;

namespace TordeNia.ConfigMgr
{
    /// <summary>
    /// Explicit numbers are fixed so stored or compared values keep their meaning; add new members
    /// with new numbers rather than renumbering.
    /// </summary>
    public enum ApplicationExternalErrorType
    {
        Unknown = 0,

        /// <summary>
        /// The ConfigMgr hash value stored in the application does not match the calculated hash for the content
        /// </summary>
        HashMismatch = 1,

        /// <summary>
        /// Content is not on the file system at the specified source path
        /// </summary>
        FileMissing = 2,
        /// <summary>
        /// Permission to access the source file path has been denied
        /// </summary>
        FileAccessDenied = 3,

        /// <summary>
        /// Embedded privateddata field of application content does not match
        /// </summary>
        RevisionMismatch = 4,
        /// <summary>
        /// When accessing the application objects through the CM_ApplicationLatest view, SDMPackageXML was either NULL or an empty xml string. 
        /// Additionally version and physical path properties of the CMApplicationContentInfo class were empty or NULL, and the cm object for the application does not match the cm object for the content.
        /// </summary>
        ServiceUnavailable = 5,

        /// <summary>
        /// One or more deployment types is missing the MSI installer or installer script file
        /// </summary>
        MissingInstaller = 6,

        /// <summary>
        /// One or more deployment types has an invalid ContentID hash value that no longer exists in the ConfigMgr content store
        /// </summary>
        MissingContent = 7,
        /// <summary>
        /// One or more higher revisions of this application exist
        /// </summary>
        IsRetired = 8,

        /// <summary>
        /// The package document was too large to store and its contents were removed
        /// </summary>
        InvalidPackageDocument = 9,
    }
}
