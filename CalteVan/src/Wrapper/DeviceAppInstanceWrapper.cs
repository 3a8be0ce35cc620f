using TordeNia.ApplicationDiscovery;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// One device on which a scanned application was found, as the device list and its CSV export
    /// show it.
    /// </summary>
    public class DeviceAppInstanceWrapper : ModelWrapper<DeviceAppInstance>
    {
        public DeviceAppInstanceWrapper(DeviceAppInstance model) : base(model)
        {
        }

        public string DeviceName => Model.DeviceName;

        public string ApplicationName => Model.ApplicationName;

        public string ApplicationVersion => Model.ApplicationVersion;

        public string Platform => Model.Platform;

        public string OSVersion => Model.OSVersion;

        public string EmailAddress => Model.EmailAddress;

        /// <summary>Where the application was found on the device (a registry key, a path or a URL).</summary>
        public string DiscoveryCrumb => Model.DiscoveryCrumb;
    }
}
