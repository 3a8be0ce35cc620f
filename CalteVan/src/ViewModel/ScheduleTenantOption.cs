/*
 * Wraps one selectable tenant with an id and name, and runs a callback given by the owner whenever
 * the selection changes.
 */
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;

namespace CalteVan.ViewModel {
    // One row in the tenant picker.
    public class ScheduleTenantOption : BindableBase {
        private readonly Action _selectionChanged;
        private bool _isSelected;

        public ScheduleTenantOption(string id, string name, bool isSelected, Action selectionChanged) {
            Id = id;
            Name = name;
            // The field is set directly, so the starting state neither raises a change nor runs
            // the callback.
            _isSelected = isSelected;
            _selectionChanged = selectionChanged;
        }

        public string Id { get; }
        public string Name { get; }

        public bool IsSelected {
            get => _isSelected;
            set {
                if (SetProperty(ref _isSelected, value)) _selectionChanged?.Invoke();
            }
        }
    }
}
