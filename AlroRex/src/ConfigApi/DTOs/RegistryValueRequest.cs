namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>Body of api/service/registryvalue (Name and Value) and of its delete route (Name only).</summary>
    public class RegistryValueRequest
    {
        public string Name { get; set; }

        public string Value { get; set; }
    }
}
