/*
 * Holds fixed content for a preview of the conflicting-process notification: a logo, texts, button
 * captions and a list of applications. The constructor stores everything once, turning null texts
 * into empty strings and a null app list into an empty collection, and selects the first app when
 * there is one. Its only command closes the preview with a positive result.
 */
using CalteVan.UIResources;
using System.Collections.Generic;
using System.Windows.Input;
using System.Windows.Media;
using System.Collections.ObjectModel;

namespace CalteVan.ViewModel.ConflictingProcess
{
    public class NotificationPreviewViewModel : ViewModelBase
    {
        public NotificationPreviewViewModel(
            ImageSource logoSource,
            string headerText,
            string mainText,
            string deferralText,
            string closeButtonText,
            string snoozeButtonText,
            IEnumerable<string> conflictingApps)
            : base(null)
        {
            LogoSource = logoSource;
            HeaderText = headerText ?? string.Empty;
            MainText = mainText ?? string.Empty;
            DeferralText = deferralText ?? string.Empty;
            CloseButtonText = closeButtonText ?? string.Empty;
            SnoozeButtonText = snoozeButtonText ?? string.Empty;
            // A null list of apps becomes an empty collection, so bindings always get a
            // collection.
            ConflictingApps = new ObservableCollection<string>(conflictingApps ?? new string[0]);
            // Preselects the first app, or null when there are none.
            SelectedConflictingApp = ConflictingApps.Count > 0 ? ConflictingApps[0] : null;

            CloseCommand = new DelegateCommand(() => { DialogResult = true; });
        }

        public ImageSource LogoSource { get; }
        public string HeaderText { get; }
        public string MainText { get; }
        public string DeferralText { get; }
        /// <summary>
        /// False for null, empty or blank-only deferral text, so the view can hide that line.
        /// </summary>
        public bool HasDeferralText => !string.IsNullOrWhiteSpace(DeferralText);
        public string CloseButtonText { get; }
        public string SnoozeButtonText { get; }
        public ObservableCollection<string> ConflictingApps { get; }
        public string SelectedConflictingApp { get; set; }
        public ICommand CloseCommand { get; }
    }
}
