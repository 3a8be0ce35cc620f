using System;


namespace PriraLix
{
    /// <summary>
    /// Shared constants used across both email and Teams messages
    /// </summary>
    public static class GeneralMessageSettings
    {
        /// <summary>
        /// Static message title for deployment reports
        /// </summary>
        public const string DeploymentReportTitleText = "Deployment update";

        /// <summary>
        /// Title text for app version section
        /// </summary>
        public const string AppVersionTitleText = "Version:";

        /// <summary>
        /// Title text for update classification section
        /// </summary>
        public const string UpdateClassificationTitleText = "Classification:";

        /// <summary>
        /// Title text for size section
        /// </summary>
        public const string SizeTitleText = "Size:";

        /// <summary>
        /// Title text for severity section
        /// </summary>
        public const string SeverityTitleText = "Severity:";

        /// <summary>
        /// Title text for CVE section
        /// </summary>
        public const string CveIdsTitleText = "CVE:";

        /// <summary>
        /// The title text for deployment update date
        /// </summary>
        public const string DeploymentUpdateDateUtcTitleText = "Time:";

        /// <summary>
        /// The title text for deployment delayed
        /// </summary>
        public const string DelayedTitleText = "Delayed:";

        /// <summary>
        /// The title text for deployment paused
        /// </summary>
        public const string PausedTitleText = "Paused:";

        /// <summary>
        /// The title text for publication type
        /// </summary>
        public const string PublicationTypeTitleText = "Type:";

        /// <summary>
        /// The title text for release notes
        /// </summary>
        public const string ReleaseNotesTitleText = "Release Notes:";

        /// <summary>
        /// The title text for assignments
        /// </summary>
        public const string AssignmentsTitleText = "Assignments";

        /// <summary>
        /// Success image URL
        /// </summary> 
        public const string SuccessImageUrl = "https://iili.io/JjeJoEx.png";

        /// <summary>
        /// Warning image URL - shared between email and Teams
        /// </summary>  
        public const string WarningImageUrl = "https://iili.io/dzAJopj.png";

        /// <summary>
        /// Failure image URL - shared between email and Teams
        /// </summary>
        public const string FailedImageUrl = "https://iili.io/JjeJnBj.png";

        /// <summary>
        /// Test message title for notification validation
        /// </summary>
        public const string TestMessageTitle = "Test notification from RallaTix Publisher";

        /// <summary>
        /// RallaTix Logo to use in messages
        /// </summary>
        public const string RallaTixLogoUrl = "https://rallatix.com/logo-short-landscape-light-background";
    }
}
