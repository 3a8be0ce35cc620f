/*
 * Holds the display data for one option in the run-sync picker: schedule id, kind, text lines,
 * chip, brushes and conflict text. Only IsSelected raises change notification. The other
 * properties are plain setters, and the derived values are not re-announced when ProductCount or
 * ChipText changes after binding.
 */
using CalteVan.UIResources;
using System;
using System.Globalization;
using System.Windows.Media;

namespace CalteVan.ViewModel.Settings
{
    public class RunSyncPickerOptionViewModel : BindableBase
    {
        private bool _isSelected;

        public int ProductCount { get; set; }

        public bool HasProducts => ProductCount > 0;

        /// <summary>
        /// For example, a ProductCount of 1 gives "Show product" and 4 gives "Show all 4 products".
        /// With zero the text would read "Show all 0 products", but HasProducts is then false.
        /// </summary>
        public string ProductsLinkText => ProductCount == 1
            ? "Show product"
            : "Show all " + ProductCount.ToString(CultureInfo.InvariantCulture) + " products";

        public System.Windows.Input.ICommand ShowProductsCommand { get; set; }

        public RunSyncPickerKind Kind { get; set; }

        public Guid? ScheduleId { get; set; }

        public string Name { get; set; }

        public string Sub { get; set; }

        public string MetaLine1Label { get; set; }

        public string MetaLine1Value { get; set; }

        public string MetaLine2Label { get; set; }

        public string MetaLine2Value { get; set; }

        public string ChipText { get; set; }

        public Brush ChipBrush { get; set; }

        public Brush ChipBackground { get; set; }

        /// <summary>
        /// A null or empty ChipText hides the chip, so an option with no text never shows a chip
        /// even when its brushes are set.
        /// </summary>
        public bool HasChip => !String.IsNullOrEmpty(ChipText);

        public Brush ColorBrush { get; set; }

        public bool IsDimmed { get; set; }

        public bool IsRunning { get; set; }

        /// <summary>
        /// Conflict description; null when there is no overlap.
        /// </summary>
        public string ConflictName { get; set; }

        /// <summary>
        /// Comma-separated names of the conflicting schedules.
        /// Null/empty when there is no conflict.
        /// </summary>
        public string ConflictTargets { get; set; }

        public bool IsSelected
        {
            get => _isSelected;
            // SetProperty stores the value and notifies the bound picker row so the selection
            // display stays in sync.
            set => SetProperty(ref _isSelected, value);
        }
    }
}
