using System.Windows;

namespace CalteVan
{
    /// <summary>
    /// The WPF application of the settings programs, created once per process by whichever starts
    /// first (ObmeRen's Program.Main or WpfBootstrapper) to hold the application-wide resources; it
    /// shuts down only when asked to.
    /// </summary>
    public partial class WpfApp : Application
    {
    }
}
