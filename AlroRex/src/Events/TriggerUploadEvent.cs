/*
 * Payloads for file upload events, all implementing IFileUploadEvent. The abstract base holds the
 * shared fields, and its two subclasses differ only in their EventName constant.
 */
using System;

namespace AlroRex.Events
{
    public abstract class TriggerFileUploadEvent : IFileUploadEvent
    {
        public string ApplicationUniqueId { get;set; }
        public string DeploymentTypeUniqueId { get;set; }

        public string UpdateId { get;set; }
        public string MigrationId { get;set; }
        public int RevisionId { get;set; }

        public string FileUploadPath { get;set; }

        public string FileCompleteUploadPath { get;set; }
    }
    
    public class TriggerSingleFileUploadEvent : TriggerFileUploadEvent
    {
        public const string EventName = "FileUpload";
    }
    
    public class TriggerMultiFileUploadEvent : TriggerFileUploadEvent
    {
        public const string EventName = "MultiFileUpload";
    }
    
    /// <summary>
    /// Does not derive from the base class and exposes its own field names.
    /// </summary>
    public class TriggerAdditionalFileUploadEvent : IFileUploadEvent
    {
        public const string EventName = "AdditionalFileUpload";
        public string ApplicationId { get;set; }
        /// <summary>
        /// An alias, so setting ApplicationUniqueId or ApplicationId changes both.
        /// </summary>
        public string ApplicationUniqueId { get => ApplicationId; set => ApplicationId = value; }
        public string DeploymentTypeId { get;set; }
        public string ProductMigrationId { get;set; }
        /// <summary>
        /// An alias, so MigrationId and ProductMigrationId always hold the same value.
        /// </summary>
        public string MigrationId { get => ProductMigrationId; set => ProductMigrationId = value; }
        public string[] FileNames { get;set; }

        public string FileUploadPath { get;set; }

        public string FileCompleteUploadPath { get;set; }
    }
}
