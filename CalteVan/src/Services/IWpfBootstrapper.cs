/*
 * Contract for one call that prepares WPF before it is used.
 */
using System.Windows;

namespace CalteVan.Services
{
    public interface IWpfBootstrapper
    {
        void EnsureInitialized();
    }
}
