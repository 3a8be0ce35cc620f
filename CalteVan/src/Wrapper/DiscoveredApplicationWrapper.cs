/*
 * Wraps a DiscoveredApplication model, exposing four string properties that read and write through
 * the base class's GetValue and SetValue calls, and tags each with a CsvHelper order and header
 * name.
 */
using TelleNo.Helpers;
using TordeNia;

namespace CalteVan.Wrapper
{
    public class DiscoveredApplicationWrapper : ModelWrapper<DiscoveredApplication>
    {
        public DiscoveredApplicationWrapper(DiscoveredApplication model) : base(model)
        {

        }

        /// <summary>
        /// Order values differ from declaration order: DeviceName is declared third yet carries
        /// Order 1, ahead of this property's 2.
        /// </summary>
        [CsvHelper(Order = 2, HeaderName = "Product Name")]
        public string ApplicationName
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        [CsvHelper(Order = 3, HeaderName = "Product Version")]
        public string ApplicationVersion
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        [CsvHelper(Order = 1, HeaderName = "Device Name")]
        public string DeviceName
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        /// <summary>
        /// The header text reads Discovery Source while the property is named DiscoveryCrumb.
        /// </summary>
        [CsvHelper(Order = 4, HeaderName = "Discovery Source")]
        public string DiscoveryCrumb
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

    }
}
