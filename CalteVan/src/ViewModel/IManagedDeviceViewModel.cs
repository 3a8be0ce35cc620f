/*
 * Dialog view model contract that lists device app instances, with CSV export, an OK command, a
 * settable target shown as a breadcrumb, and informational notes.
 */
using CalteVan.Wrapper;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public interface IManagedDeviceViewModel
    {
        bool? DialogResult { get; set; } // Public property
        ObservableCollection<DeviceAppInstanceWrapper> DeviceAppInstances { get; }
        ICommand ExportCsvCommand { get; }
        ICommand OkCommand { get; }
        string Target { get; set; }
        bool CrumbIsURI { get; }
        ObservableCollection<string> InfoNotes { get; }

    }
}
