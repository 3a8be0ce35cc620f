/*
 * Describes one content file of a mobile app as Graph exchanges it, with its storage URI, sizes,
 * commit flag and upload state. The constructor sets only the type tag. The upload-state enum
 * declared here is also used by Win32LoBApp.
 */
using System;

using Newtonsoft.Json;

namespace CyraTia
{
    public class MobileAppContentFile
    {
        public MobileAppContentFile()
        {
            odatatype = "#microsoft.graph.mobileAppContentFile";
        }
        
        [JsonProperty(PropertyName = "@odata.type")]
         public string odatatype { get; set; }// "microsoft.graph.mobileAppContentFile"
        public string azureStorageUri  { get; set; }// "string",
        public bool isCommitted  { get; set; }// true,
        public string id { get; set; }// "string",
        public DateTime createdDateTime { get; set; }// "string (timestamp)",
        public string name  { get; set; }// "string",
        public long size  { get; set; }// 0,
        public long sizeEncrypted  { get; set; }// 0,
        public DateTime azureStorageUriExpirationDateTime  { get; set; }// "string (timestamp)",
        public string manifest { get; set; }// "binary",

        //https://docs.microsoft.com/en-us/graph/api/resources/intune-apps-mobileappupload?view=graph-rest-beta
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public enum mobileAppContentFileUploadState
        {
            success,
            transientError,
            error,
            unknown,
            /// <summary>
            /// Members after an explicit value count up from it, so azureStorageUriRequestPending
            /// is 101 and commitFileTimedOut is 303. The JSON carries the names, not these numbers.
            /// </summary>
            azureStorageUriRequestSuccess = 100,
            azureStorageUriRequestPending,
            azureStorageUriRequestFailed,
            azureStorageUriRequestTimedOut,
            azureStorageUriRenewalSuccess = 200,
            azureStorageUriRenewalPending,
            azureStorageUriRenewalFailed,
            azureStorageUriRenewalTimedOut,
            commitFileSuccess = 300,
            commitFilePending,
            commitFileFailed,
            commitFileTimedOut
        }
        /// <summary>
        /// success is 0, so a new object reports success until set, and Include still writes it
        /// when defaults are skipped.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public mobileAppContentFileUploadState uploadState  { get; set; }// "string",

        public bool isFrameworkFile { get; set; }
        public bool isDependency { get; set; }
    }
}
