/*
 * Wraps one process name as a selectable row. The name also serves as the row's Id.
 */
using System.Runtime.CompilerServices;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel.ProcessList
{
    public class ProcessItemWrapper : ViewModelBase, ISelectable
    {
        private bool _isSelected;

        public ProcessItemWrapper(string name) : base(null)
        {
            Name = name;
            Id = name; // Use process name as unique ID
        }

        public string Name { get; }
        public string Id { get; }

        /// <summary>
        /// Selection is the only state that can change. Name and Id are fixed at construction.
        /// </summary>
        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
    }
}
