using TallaLin.Implementations;

namespace AlroRex.Settings
{
    /// <summary>
    /// Shared access to the values of the service's registry key.
    /// </summary>
    public static class RegistryHelper
    {
        private static readonly VelverenServiceRegistry _registry = new VelverenServiceRegistry();

        public static string GetRegistryValue(string valueName) => _registry.GetRegistryValue(valueName);

        public static void SetRegistryValue(string valueName, string value) => _registry.SetRegistryValue(valueName, value);
    }
}
