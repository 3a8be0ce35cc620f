using AlroRex.Factories;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Base of the information dialogs: a read-only, filterable list of items in the columns that the
    /// subclass configures, with notes above it and OK/Cancel below.
    /// </summary>
    /// <typeparam name="T">The type of the listed items.</typeparam>
    public abstract class InformationDialogViewModelBase<T> : ViewModelBase, IInformationDialogSelectionOptions
    {
        private string _filter = string.Empty;
        private string _target = string.Empty;
        private ICollectionView _view;

        protected InformationDialogViewModelBase(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            OkCommand = new DelegateCommand(OnOkExecute);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public ObservableCollection<T> Items { get; } = new ObservableCollection<T>();

        /// <summary>The filtered and sorted view of <see cref="Items"/> that the dialog shows.</summary>
        public ICollectionView View
        {
            get
            {
                if (_view == null)
                {
                    _view = CollectionViewSource.GetDefaultView(Items);
                    _view.Filter = item => item is T typed && ItemFilterCheck(typed);
                }

                return _view;
            }
        }

        public string WindowTitle { get; set; } = "Information";
        public double WindowWidth { get; set; } = 500;
        public double WindowHeight { get; set; } = 600;

        /// <summary>Label for the item type displayed in the header.</summary>
        public string ItemType { get; set; } = "Items";

        /// <summary>Optional name of what the items belong to, shown in the header.</summary>
        public string Target
        {
            get => _target;
            set
            {
                if (SetProperty(ref _target, value))
                {
                    RaisePropertyChanged(nameof(Header));
                }
            }
        }

        public string Header => !string.IsNullOrEmpty(Target) ? $"{ItemType} for {Target}" : ItemType;

        /// <summary>Lines shown below the header.</summary>
        public ObservableCollection<string> Notes { get; } = new ObservableCollection<string>();

        /// <summary>Documentation URL for the help button.</summary>
        public string Documentation { get; set; }

        public string OkButtonText { get; set; } = "OK";
        public string CancelButtonText { get; set; } = "Cancel";
        public bool ShowCancelButton { get; set; }

        /// <summary>Whether a row can be selected; the rows of a plain list are not.</summary>
        public bool IsRowSelectable { get; set; } = true;

        public ColumnConfig ColumnConfig { get; } = new ColumnConfig();

        /// <summary>Search text; changing it refreshes the view.</summary>
        public string Filter
        {
            get => _filter;
            set
            {
                if (SetProperty(ref _filter, value))
                {
                    _view?.Refresh();
                }
            }
        }

        /// <summary>A third button (between OK and Cancel) that a subclass may offer.</summary>
        public string SecondaryButtonText { get; set; }
        public bool ShowSecondaryButton { get; set; }
        public ICommand SecondaryCommand { get; set; }

        /// <summary>The Refresh button runs <see cref="ViewModelBase.RefreshCommand"/>.</summary>
        public string RefreshButtonText { get; set; } = "Refresh";
        public bool ShowRefreshButton { get; set; }

        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>Whether the item passes the search text.</summary>
        protected abstract bool ItemFilterCheck(T item);

        protected virtual void OnOkExecute()
        {
            DialogResult = true;
        }

        /// <summary>
        /// Sets the window width to the visible columns' widths plus the overhead, within the bounds.
        /// </summary>
        protected void AutoSizeWidth(double minWidth = 500, double maxWidth = 1200, double horizontalOverhead = 50)
        {
            double columnsWidth = ColumnConfig.Columns
                .Where(c => c.Visibility != Visibility.Collapsed)
                .Sum(c => !double.IsNaN(c.StartingWidth) && c.StartingWidth > 0 ? c.StartingWidth : 150);
            WindowWidth = Math.Max(minWidth, Math.Min(maxWidth, columnsWidth + horizontalOverhead));
        }
    }
}
