namespace CalteVan.ViewModel
{
    using AlroRex.Factories;
    using CalteVan.UIResources;
    using CalteVan.Wrapper.Interfaces;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Data;
    using System.Windows.Input;

    /// <summary>
    /// Base class for dialog-based item pickers with OK/Cancel functionality.
    /// </summary>
    /// <typeparam name="T">The type of item being picked, must implement ISelectable.</typeparam>
    public abstract class PickerDialogViewModelBase<T> : PickerViewModelBase<T> where T : ISelectable
    {
        public string WindowTitle { get; set; } = "Select Items";
        public double WindowWidth { get; set; } = 500;
        public double WindowHeight { get; set; } = 600;

        /// <summary>
        /// Label for the item type displayed in the header.
        /// </summary>
        public string ItemType { get; set; } = "Items";

        /// <summary>
        /// Optional target name providing context for which layer items are being assigned to.
        /// When set: Header displays "Select [ItemType] for [Target]"
        /// When empty: Header displays "Select [ItemType]"
        /// </summary>
        public string Target { get; set; } = string.Empty;

        /// <summary>
        /// Optional notes displayed below the dialog header.
        /// </summary>
        public List<string> Notes { get; } = new List<string>();

        /// <summary>
        /// Dynamic header text that changes based on Target property.
        /// </summary>
        public string Header => !string.IsNullOrEmpty(this.Target)
            ? $"Select {this.ItemType} for {this.Target}"
            : $"Select {this.ItemType}";

        /// <summary>
        /// Search filter text; changing it refreshes the view.
        /// </summary>
        private string _filter = string.Empty;
        public string Filter
        {
            get => this._filter; set
            {
                if (this.SetProperty(ref this._filter, value))
                {
                    this.View?.Refresh();
                }
            }
        }

        public string OkButtonText { get; set; } = "OK";

        public string CancelButtonText { get; set; } = "Cancel";

        public bool ShowCheckboxes { get; set; } = true;

        public override ICollectionView View { get; }

        public ColumnConfig ColumnConfig { get; } = new ColumnConfig();

        /// <summary>
        /// Calculates optimal window width based on column configuration.
        /// </summary>
        /// <param name="padding">Additional padding for borders and margins.</param>
        /// <returns>Calculated width in pixels.</returns>
        protected double CalculateOptimalWidth(double padding = 50)
        {
            var totalWidth = 0.0;

            foreach (var column in this.ColumnConfig.Columns)
            {
                // Skip hidden columns
                if (column.Visibility == Visibility.Collapsed) continue;

                // Use explicit StartingWidth if set, otherwise estimate based on cell type
                if (!double.IsNaN(column.StartingWidth) && column.StartingWidth > 0)
                {
                    totalWidth += column.StartingWidth;
                }
                else
                {
                    // Estimate column width based on data type for auto-sizing columns
                    totalWidth += column.DataType switch
                    {
                        ColumnDataType.Integer => 80,  // Numeric columns need less space
                        ColumnDataType.DateTime => 120, // Date columns are moderately wide
                        _ => column.CellType switch
                        {
                            CellType.SelectedColumn => 40,  // Checkbox header
                            CellType.ImageColumn => 30,     // Icon/image column
                            CellType.TextColumn => column.DataType == ColumnDataType.LongText ? 300 : 150, // Text columns
                            _ => 100   // Other column types
                        }
                    };
                }
            }

            return totalWidth + padding;
        }

        /// <summary>
        /// Sets the window width to fit the column configuration optimally,
        /// with constraints to keep it usable.
        /// </summary>
        /// <param name="minWidth">Minimum window width.</param>
        /// <param name="maxWidth">Maximum window width.</param>
        /// <param name="padding">Additional padding for borders and margins.</param>
        protected void AutoSizeWidth(double minWidth = 500, double maxWidth = 1200, double padding = 50)
        {
            var optimalWidth = this.CalculateOptimalWidth(padding);
            this.WindowWidth = Math.Max(minWidth, Math.Min(maxWidth, optimalWidth));
        }

        /// <summary>
        /// Sets the window width to exactly fit the column configuration
        /// without additional constraints.
        /// </summary>
        /// <param name="padding">Additional padding for borders and margins.</param>
        protected void FitWidthToColumns(double padding = 50)
        {
            this.WindowWidth = this.CalculateOptimalWidth(padding);
        }

        protected PickerDialogViewModelBase(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            this.View = CollectionViewSource.GetDefaultView(this.Items);
            // Layer subclass filtering
            this.View.Filter = this.ItemFilterPredicate;

            this.AddCommand = new DelegateCommand(this.OnAddExecute, () => !this.IsLoading);
            this.RemoveCommand = new DelegateCommand(this.OnRemoveExecute, this.CanExecuteRemove);
            this.ResetToDefaultCommand = new DelegateCommand(this.OnResetToDefaultExecute, () => !this.IsLoading);
            this.OkCommand = new DelegateCommand(this.OnOkExecute, this.CanExecuteOk);
            this.CancelCommand = new DelegateCommand(() => this.DialogResult = false);
            this.PropertyChanged += this.OnViewModelPropertyChanged;
        }

        public ICommand AddCommand { get; }

        protected virtual void OnAddExecute()
        { }

        public ICommand RemoveCommand { get; }

        protected virtual void OnRemoveExecute()
        {
            var selectedItems = this.SelectedItems.ToList();

            foreach (var item in selectedItems)
            {
                this.Items.Remove(item);
            }
        }

        public ICommand ResetToDefaultCommand
        { get; }

        protected virtual void OnResetToDefaultExecute()
        { }

        public ICommand OkCommand { get; }

        protected virtual void OnOkExecute()
        {
            this.DialogResult = true;
        }

        public ICommand CancelCommand { get; }

        protected virtual bool CanExecuteRemove()
        {
            if (this.IsLoading) return false;

            return this.SelectedCount > 0;
        }

        protected virtual bool CanExecuteOk()
        {
            if (this.IsLoading) return false;

            return this.CanSelectNone || this.SelectedCount > 0;
        }

        private bool ItemFilterPredicate(object obj)
        {
            if (obj is T typed)
            {
                return this.ItemFilterCheck(typed);
            }
            return false;
        }

        protected abstract bool ItemFilterCheck(T item);

        /// <summary>
        /// Permissions - Allows subclasses to control which actions are permitted.
        /// </summary>
        public bool CanAdd { get; set; }

        public bool CanRemove { get; set; }

        public bool CanReset { get; set; }

        public bool CanRefresh { get; set; }

        public bool CanEnforce { get; set; }

        public bool CanSelectNone { get; set; }

        /// <summary>
        /// Documentation URL for the help button.
        /// </summary>
        public string Documentation { get; set; }

        /// <summary>
        /// Backing field for the Enforce property.
        /// </summary>
        private bool _enforce;

        /// <summary>
        /// Gets or sets whether enforcement is enabled.
        /// </summary>
        public bool Enforce
        {
            get => this._enforce;
            set => this.SetProperty(ref this._enforce, value);
        }

        public DataGridSelectionMode SelectionMode => this.ShowCheckboxes ? DataGridSelectionMode.Picker : DataGridSelectionMode.Management;

        /// <summary>
        /// Gets the IDs of all currently selected items.
        /// Used by views to persist selection state.
        /// </summary>
        /// <returns>Collection of selected item IDs.</returns>
        public ICollection<string> GetSelectedItemIds()
        {
            return this.Items.Where(item => item.IsSelected).Select(item => item.Id).ToList();
        }

        /// <summary>
        /// Restores selection state for items by their IDs.
        /// Used by views to restore persisted selection state.
        /// </summary>
        /// <param name="ids">Collection of item IDs to select.</param>
        public void SetSelectedItemIds(IEnumerable<string> ids)
        {
            if (ids == null) return;

            var idSet = new HashSet<string>(ids, StringComparer.OrdinalIgnoreCase);
            foreach (var item in this.Items)
            {
                item.IsSelected = idSet.Contains(item.Id);
            }
        }

        /// <summary>
        /// Refreshes command availability when the loading state or the selection count changes.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="PropertyChangedEventArgs"/> instance containing the event data.</param>
        private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(this.IsLoading):
                    ((DelegateCommand)this.AddCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)this.RemoveCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)this.ResetToDefaultCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)this.OkCommand).RaiseCanExecuteChanged();
                    if (this.RefreshCommand is DelegateCommand refreshCommnad)
                    {
                        refreshCommnad.RaiseCanExecuteChanged();
                    }
                    break;

                case nameof(this.SelectedCount):
                    ((DelegateCommand)this.RemoveCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)this.OkCommand).RaiseCanExecuteChanged();
                    break;
            }
        }
    }
}
