using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using AlroRex.Factories;
using TordeNia.Intune;

namespace CalteVan.ViewModel.Intune.TenantMismatchChecker
{
    /// <summary>
    /// Lists the published apps whose tenant does not match the settings, filtered by mismatch
    /// type. No Config API route reports the mismatches, so its caller hands them in through
    /// <see cref="SetItems"/>.
    /// </summary>
    public class TenantMismatchCheckerViewModel : ViewModelBase
    {
        private MismatchType _selectedMismatchType = MismatchType.All;

        public TenantMismatchCheckerViewModel(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            Title = "Intune Tenant Mismatch Checker";
        }

        public ObservableCollection<TenantMismatchItemWrapper> Items { get; } = new ObservableCollection<TenantMismatchItemWrapper>();

        /// <summary>All (the enum's default) shows every item.</summary>
        public MismatchType SelectedMismatchType
        {
            get => _selectedMismatchType;
            set
            {
                if (SetProperty(ref _selectedMismatchType, value))
                {
                    RaisePropertyChanged(nameof(FilteredItems));
                }
            }
        }

        public IEnumerable<TenantMismatchItemWrapper> FilteredItems =>
            SelectedMismatchType == MismatchType.All ? Items : Items.Where(item => item.MismatchType == SelectedMismatchType);

        public IEnumerable<TenantMismatchItemWrapper> SelectedItems => Items.Where(item => item.IsSelected);

        public void SetItems(IEnumerable<TenantMismatchItem> items)
        {
            Items.Clear();
            foreach (var item in items ?? Enumerable.Empty<TenantMismatchItem>())
            {
                Items.Add(new TenantMismatchItemWrapper(item));
            }

            RaisePropertyChanged(nameof(FilteredItems));
        }
    }
}
