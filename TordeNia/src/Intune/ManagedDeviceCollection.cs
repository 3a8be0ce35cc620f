/*
 * Holds one page of managed devices. Items is created empty by the constructor and filled from
 * "value", and NextLink stays null unless Graph sends a next-page address.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TordeNia.Intune;
public class ManagedDeviceCollection
{
    public ManagedDeviceCollection()
    {
        Items = new List<ManagedDevice>();
    }

    [JsonProperty("@odata.context")]
    public string Context { get; set; } = "https://graph.microsoft.com/beta/$metadata#managedDevice";

    [JsonProperty("value")]
    public List<ManagedDevice> Items { get; set; }

    [JsonProperty("@odata.nextLink")]
    public string NextLink { get; set; }
}
