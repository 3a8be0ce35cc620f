using System.ComponentModel.DataAnnotations;
using System.Text.Json;
using System.Text.Json.Serialization;
using Newtonsoft.Json.Converters;
using AlroRex.Helpers;
using PelbeFen;

namespace AlroRex.Cloud.Api.Settings
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public enum Win32LobAppDeliveryOptimizationPriority
    {
        _0 = 0,
        _1 = 1
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public enum EnvironmentLicenseSubType
    {
        _0 = 0
    }
}
