using LiteDB;
using TelleNo.Helpers;
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;
using TorriLor;

namespace TordeNia.Dtos
{
    /// <summary>
    /// DTO representing the data for an Application entry in the Published Applications list
    /// </summary>
    public class PackageDto
    {
        /// <summary>
        /// The unique identifier of the Package
        /// </summary>
        [CsvHelper(Order = 1)]
        public Guid ID { get; set; }

        /// <summary>
        /// The unique identifier of the vendor within WSUS
        /// </summary>
        [CsvHelper(Exclude = true)]
        public Guid? VendorId { get; set; }

        /// <summary>
        /// The unique identifier of the product within WSUS
        /// </summary>
        [CsvHelper(Exclude = true)]
        public Guid? ProductId { get; set; }

        /// <summary>
        /// The vendor name of the application
        /// </summary>
        [CsvHelper(Order = 2)]
        public string Vendor { get; set; } = string.Empty;

        /// <summary>
        /// The product name of the application
        /// </summary>
        [CsvHelper(Order = 3)]
        public string Product { get; set; } = string.Empty;

        /// <summary>
        /// The title of the Application
        /// </summary>
        [CsvHelper(Order = 4)]
        public string Title { get; set; } = string.Empty;

        /// <summary>
        /// The command line options to install the Application unattended
        /// </summary>
        [CsvHelper(Order = 8)]
        public string CommandLine { get; set; }

        /// <summary>
        /// The URL to find more information about the Application
        /// </summary>
        [CsvHelper(Order = 11)]
        public string MoreInfoUrl { get; set; }

        /// <summary>
        /// The file size of the Application
        /// </summary>
        [CsvHelper(Order = 6)]
        public string FileSize { get; set; }

        /// <summary>
        /// The uncalculated file size of the file
        /// </summary>
        [CsvHelper(Order = 7)]
        public long FileSizeBytes { get; set; }

        /// <summary>
        /// The URL where the application is downloaded
        /// </summary>
        [CsvHelper(Order = 5, HeaderName = "File")]
        public string DownloadUrl { get; set; }

        /// <summary>
        /// The SHA1 hash of the Application
        /// </summary>
        [CsvHelper(Order = 9)]
        public string? SHA1 { get; set; }

        /// <summary>
        /// The SHA256 hash of the Application
        /// </summary>
        [CsvHelper(Order = 10)]
        public string? Digest { get; set; }

        /// <summary>
        /// The file name of the Application, alias DownloadUrl
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string? FileName { get; set; }

        /// <summary>
        /// The security rating of the Application in WSUS
        /// </summary>
        [CsvHelper(Exclude = true)]
        public WsusSecurityRating SecurityRating { get; set; }

        /// <summary>
        /// The update classification of the Application
        /// </summary>
        [CsvHelper(Exclude = true)]
        public WsusPackageUpdateClassification Classification { get; set; }

        /// <summary>
        /// The publication state of the Application
        /// </summary>
        [CsvHelper(Exclude = true)]
        public WsusPublicationState PublicationState { get; set; }

        /// <summary>
        /// Date that the package was created
        /// </summary>
        [CsvHelper(Exclude = true)]
        public DateTime CreationDate { get; set; }

        /// <summary>
        /// The version number of the package
        /// </summary>
        [CsvHelper(Order = 12, HeaderName = "Version")]
        public string Version => Title?.ExtractReleaseNumber() ?? string.Empty;

        /// <summary>
        /// The creation date of the package
        /// </summary>
        [CsvHelper(Order = 13, HeaderName = "Release Date")]
        public string ReleaseDate => CreationDate != default ? CreationDate.ToString("yyyy-MM-dd") : string.Empty;

        /// <summary>
        /// The support URL for the Application
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string? SupportUrl { get; set; }

        /// <summary>
        /// Applicability rules for the package
        /// </summary>
        [CsvHelper(Exclude = true)]
        public PackageApplicabilityDto ApplicabilityRules { get; set; } = new PackageApplicabilityDto();

        /// <summary>
        /// The CVE IDs that have been addressed in this package
        /// </summary>
        [CsvHelper(Exclude = true)]
        public List<string> CveIds { get; set; } = new List<string>();
        
        /// <summary>
        /// Status in relation to the package metadata being in C:\ProgramData\RallaTix\Publishing\&lt;PackageID&gt;\metadata.cab
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string StagingFileStatus { get; set; } = string.Empty;

        /// <summary>
        /// The return codes for the package
        /// </summary>
        [CsvHelper(Exclude = true)]
        public List<ReturnCodeEntry> ReturnCodes { get; set; } = new List<ReturnCodeEntry>();

        /// <summary>
        /// Long form description of the package
        /// </summary>
        [CsvHelper(Exclude = true)]
        public string? Description { get; set; }
    }

    /// <summary>
    /// Applicability rules for a package
    /// </summary>
    public class PackageApplicabilityDto
    {
        /// <summary>
        /// IsInstalledRule, which is a pretty-printed PowerShell script
        /// </summary>
        public string IsInstalledRule { get; set; } = string.Empty;

        /// <summary>
        /// IsInstallableRule, which is a pretty-printed PowerShell script
        /// </summary>
        public string IsInstallableRule { get; set; } = string.Empty;

        /// <summary>
        /// IsInstalledRule, which is a raw PowerShell script
        /// </summary>
        public string RawIsInstalledRule { get; set; } = string.Empty;

        /// <summary>
        /// IsInstallableRule, which is a raw PowerShell script
        /// </summary>
        public string RawIsInstallableRule { get; set; } = string.Empty;
    }
}
