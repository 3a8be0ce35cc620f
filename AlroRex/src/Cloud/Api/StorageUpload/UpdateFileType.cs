namespace AlroRex.Cloud.Api.StorageUpload
{
    public enum UpdateFileType
    {
        /// <summary>Used for software updates</summary>
        Unspecified = 0,
        /// <summary>Used for Software Updates and Applications</summary>
        Installation = 1,
        /// <summary>Can be used for any product type (Software updates and Applications)</summary>
        Extra = 2,
        /// <summary>(ZIP) Used for Applications and Software updates</summary>
        Zip = 3,
        /// <summary>Used for Software updates</summary>
        MST = 4,
        /// <summary>
        /// The numbers are set explicitly, so keep existing values when adding members.
        /// </summary>
        AdditionalConfig = 5
    }
}
