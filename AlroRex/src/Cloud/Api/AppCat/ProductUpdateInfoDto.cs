using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace AlroRex.Cloud.Api.AppCat
{
	[System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
	public class ProductUpdateInfoDto 
	{
	    [JsonProperty("notes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Notes { get; set; }

	    [JsonProperty("displayName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string DisplayName { get; set; }

	    [JsonProperty("iconName", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string IconName { get; set; }

	    [JsonProperty("vendor", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public Vendor Vendor { get; set; }

	    [JsonProperty("description", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Description { get; set; }

	    [JsonProperty("productId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string ProductId { get; set; }

	    [JsonProperty("updateId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string UpdateId { get; set; }

	    [JsonProperty("installContext", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public InstallationBehavior? InstallContext { get; set; }

	    [JsonProperty("version", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Version { get; set; }

	    [JsonProperty("appFeatures", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string AppFeatures { get; set; }

	    [JsonProperty("silentInstallParameters", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string SilentInstallParameters { get; set; }

	    [JsonProperty("silentUninstallArg", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string SilentUninstallArg { get; set; }

	    [JsonProperty("architecture", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public RequirementArchitecture Architecture { get; set; }

	    [JsonProperty("language", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Language { get; set; }

	    [JsonProperty("conflictingProcesses", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<string> ConflictingProcesses { get; set; }

	    [JsonProperty("msiProductCode", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string MsiProductCode { get; set; }

	    [JsonProperty("mspProductCode", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string MspProductCode { get; set; }

	    [JsonProperty("revisionId", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public int RevisionId { get; set; }

	    [JsonProperty("customUninstallScript", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public CustomScriptDto CustomUninstallScript { get; set; }

	    [JsonProperty("psadtVersion", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public PsadtContentVersion PsadtVersion { get; set; }

	    [JsonProperty("installerType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public InstallerType InstallerType { get; set; }

	    [JsonProperty("accessType", Required = Required.DisallowNull, NullValueHandling = NullValueHandling.Ignore)]
	    public CustomAppAccessType AccessType { get; set; }

	    [JsonProperty("customersWithAccess", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<CustomerShortInfoDto> CustomersWithAccess { get; set; }

	    [JsonProperty("deploymentsExistsPerCustomerId", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<CustomerShortInfoDto> DeploymentsExistsPerCustomerId { get; set; }

	    [JsonProperty("detectionRules", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public DetectionRulesDto DetectionRules { get; set; }

	    [JsonProperty("returnCodes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public System.Collections.Generic.ICollection<ReturnCodeDto> ReturnCodes { get; set; }

	    [JsonProperty("developer", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Developer { get; set; }

	    [JsonProperty("owner", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string Owner { get; set; }

	    [JsonProperty("intuneNotes", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string IntuneNotes { get; set; }

	    [JsonProperty("moreInfoUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string MoreInfoUrl { get; set; }

	    [JsonProperty("privacyUrl", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public string PrivacyUrl { get; set; }

	    [JsonProperty("customRequirements", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
	    public CustomRequirementsDto CustomRequirements { get; set; }

	}

}
