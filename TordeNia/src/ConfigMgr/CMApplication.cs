/*
 * Models a Configuration Manager application as plain property bags. CMApplication holds the
 * application record, which LiteDB stores under ModelName as its document key, and it reads its
 * Name, Scope and Version through a CMAppObjectId. CMAppObjectId parses and rebuilds the
 * slash-separated Scope/Name/Version identifier. The content, content-reference and dependency
 * classes carry nested data, with no logic beyond copying an Id.
 */
using LiteDB;
using TelleNo.Helpers;
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia.ConfigMgr
{
    public class CMApplication : MigrationBaseClass
    {
        public string ApplicabilityCondition { get; set; }
        public string CategoryInstance_UniqueIDs { get; set; }
        public int CI_ID { get; set; }
        public string CI_UniqueID { get; set; }
        public int CIType_ID { get; set; }
        public int CIVersion { get; set; }
        public int ConfigurationFlags { get; set; }
        public string CreatedBy { get; set; }
        public DateTime? DateCreated { get; set; }
        public DateTime? DateLastModified { get; set; }
        public IList<CMDeploymentInfo> DeploymentInfo { get; set; }
        public IList<CMDeploymentType> DeploymentTypes { get; set; }
        public IList<CMDisplayInfo> DisplayInfo { get; set; }
        public DateTime? EffectiveDate { get; set; }
        public bool Enabled { get; set; }
        public int EULAAccepted { get; set; }
        public bool EULAExists { get; set; }
        public DateTime? EULASignoffDate { get; set; }
        public string EULASignoffUser { get; set; }
        public int Featured { get; set; }
        public bool HasContent { get; set; }
        public CMAppObjectId Id { get; set; }
        public bool IsBundle { get; set; }
        public bool IsDeployable { get; set; }
        public bool IsDeployed { get; set; }
        public bool IsDigest { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsExpired { get; set; }
        public bool IsHidden { get; set; }
        public bool IsLatest { get; set; }
        public bool IsQuarantined { get; set; }
        public bool IsSuperseded { get; set; }
        public bool IsSuperseding { get; set; }
        public bool IsUserDefined { get; set; }
        public bool IsVersionCompatible { get; set; }
        public string LastModifiedBy { get; set; }
        public int LogonRequirement { get; set; }
        public string Manufacturer { get; set; }
        public int ModelID { get; set; }
        /// <summary>
        /// ModelName, not Id, is the LiteDB document key, so records that share a ModelName share
        /// one key.
        /// </summary>
        [BsonId]
        public string ModelName { get; set; }
        /// <summary>
        /// Name, Scope and Version have no setter and are read straight from Id, so Id must be
        /// assigned before any of them is read; with a null Id, each of them throws
        /// NullReferenceException.
        /// </summary>
        public string Name => Id.Name;
        public int? NumberOfApplicationGroups { get; set; }
        public int? NumberOfDependentDTs { get; set; }
        public int? NumberOfDependentTS { get; set; }
        public int? NumberOfDeployments { get; set; }
        public int? NumberOfDeploymentTypes { get; set; }
        public int? NumberOfDevicesWithApp { get; set; }
        public int? NumberOfDevicesWithFailure { get; set; }
        public int? NumberOfSettings { get; set; }
        public int? NumberOfUsersWithApp { get; set; }
        public int? NumberOfUsersWithFailure { get; set; }
        public int? NumberOfUsersWithRequest { get; set; }
        public int? NumberOfVirtualEnvironments { get; set; }
        public string ObjectPath { get; set; }
        public string PackageID { get; set; }
        public int PermittedUses { get; set; }
        public string PlatformCategoryInstance_UniqueIDs { get; set; }
        public int PlatformType { get; set; }
        public string PublisherVersion { get; set; }
        public string Scope => Id.Scope;
        public SMS_SDMPackageLocalizedData SDMPackageLocalizedData { get; set; }
        public int SDMPackageVersion { get; set; }
        public string SDMPackageXML { get; set; }
        public string SecuredScopeNames { get; set; }
        public string SedoObjectVersion { get; set; }
        public string SoftwareVersion { get; set; }
        public int SourceCIVersion { get; set; }
        public string SourceModelName { get; set; }
        public string SourceSite { get; set; }
        public DateTime? SummarizationTime { get; set; }
        /// <summary>
        /// This is null when Id was built with the parameterless constructor and its Version was
        /// never set.
        /// </summary>
        public int? Version => Id.Version;


    }

    /// <summary>
    /// Unique ID for an application
    /// </summary>
    /// <see cref="https://learn.microsoft.com/en-us/mem/configmgr/develop/reference/apps/sms_application-server-wmi-class#syntax-for-the-objectid-property"/>
    public class CMAppObjectId
    {

        /// <summary>
        /// Splits on '/' and requires exactly three parts: "S1/App1/4" gives Scope "S1", Name
        /// "App1" and Version 4. Two or four parts throw ArgumentException, a non-numeric third
        /// part makes int.Parse throw FormatException, and a null id throws before the length
        /// check. Empty parts are accepted, so "//4" yields an empty Scope and Name.
        /// </summary>
        public CMAppObjectId(string id)
        {
            var splits = id.Split('/');
            if (splits.Length == 3)
            {
                this.Scope = splits[0];
                this.Name = splits[1];
                this.Version = int.Parse(splits[2]);
            }
            else
            {
                throw new ArgumentException("The ID must be in the format 'Scope:Name:Version'");
            }
        }

        /// <summary>
        /// Leaves Name, Scope and Version null until their setters fill them.
        /// </summary>
        public CMAppObjectId()
        {

        }

        public string Name { get; set; }
        public string Scope { get; set; }
        public int? Version { get; set; }

        /// <summary>
        /// Joins Scope and Name with '/', then strips whitespace and slashes from the ends.
        /// string.Join writes a null part as empty, so a null Scope with Name "App1" gives "/App1",
        /// which trims to "App1".
        /// </summary>
        public string ToModelNameString()
        {
            return string.Join("/", this.Scope, this.Name).Trim().Trim('/');
        }

        /// <summary>
        /// Works like ToModelNameString but appends the version. A null Version adds an empty last
        /// part, so "S1/App1/" trims back to "S1/App1", while "S1/App1/4" can be parsed again by
        /// the string constructor.
        /// </summary>
        public override string ToString()
        {
            return string.Join("/", this.Scope, this.Name, this.Version.HasValue ? this.Version.ToString() : string.Empty).Trim().Trim('/');
        }
    }

    /// <summary>
    /// Holds the content's file list and location; CMContentRef keeps only the Id.
    /// </summary>
    public class CMContent
    {
        public IList<CMContentFile> Files { get; set; }
        public string Id { get; set; }
        public string Location { get; set; }
    }

    public class CMContentFile
    {
        public List<string> ConflictingProcesses { get; set; }
        /// <summary>
        /// The key type is written with its full namespace because, inside this class, the bare
        /// name HashAlgorithm means the int? property below.
        /// </summary>
        public Dictionary<PelbeFen.Enums.HashAlgorithm, string> Hashes { get; set; }
        public string Hash { get; set; }
        public int? HashAlgorithm { get; set; }
        public string HashCalcFailed { get; set; }
        public string Icon { get; set; }
        public string Manufacturer { get; set; }
        public string Name { get; set; }
        public string ProductCode { get; set; }
        public int? ProductLanguage { get; set; }
        public string ProductName { get; set; }
        public string ProductVersion { get; set; }
        public long Size { get; set; }
        public string UpgradeCode { get; set; }
    }

    public class CMContentRef
    {
        /// <summary>
        /// Both copy constructors take only the Id, and passing null to either throws
        /// NullReferenceException.
        /// </summary>
        public CMContentRef(CMContent content)
        {
            Id = content.Id;
        }

        public CMContentRef(CMContentRef contentRef)
        {
            Id = contentRef.Id;
        }

        public CMContentRef()
        {
        }

        public string Id { get; set; }
    }

    public class CMDependency
    {
        public string ApplicationAuthoringScopeId { get; set; }
        public string ApplicationLogicalName { get; set; }
        public string DeploymentTypeAuthoringScopeId { get; set; }
        /// <summary>
        /// These values are nullable, so a field that was never supplied stays null instead of
        /// taking a default value.
        /// </summary>
        public CMDeploymentTypeDesiredState? DeploymentTypeDesiredState { get; set; }
        public string DeploymentTypeLogicalName { get; set; }
        public bool? EnforceDesiredState { get; set; }
        public int? Priority { get; set; }
    }

    public class CMDependencyGroup
    {
        /// <summary>
        /// The group joins its dependencies under Operator; the string is stored as given, with no
        /// check.
        /// </summary>
        public List<CMDependency> Dependencies { get; set; }
        public string DisplayName { get; set; }
        public string Operator { get; set; }
    }
}
