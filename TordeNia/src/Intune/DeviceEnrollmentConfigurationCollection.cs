/*
 * Holds one page of enrollment configurations from Graph. Items come from "value", and NextLink,
 * empty by default, carries the "@odata.nextLink" address of the following page when Graph sends
 * one.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune;

public class DeviceEnrollmentConfigurationCollection
{
    [JsonProperty("@odata.context")]
    public string Context { get; set; } = "https://graph.microsoft.com/beta/$metadata#deviceEnrollmentConfigurations";
    
    [JsonProperty("value")]
    public List<DeviceEnrollmentConfiguration> Items { get; set; } = new();
    
    [JsonProperty("@odata.nextLink")]
    public string NextLink { get; set; } = string.Empty;
}
