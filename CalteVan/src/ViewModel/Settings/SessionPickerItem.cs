using CalteVan.UIResources;

namespace CalteVan.ViewModel.Settings
{
    /// <summary>An open settings session that the user may disconnect, as the session picker lists it.</summary>
    public class SessionPickerItem : BindableBase
    {
        private bool _isSelected;

        public string SessionId { get; set; }

        public string DisplayText { get; set; }

        /// <summary>Whether the session may be picked (it is idle long enough, or this is the server).</summary>
        public bool IsSelectable { get; set; }

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value && IsSelectable);
        }
    }
}
