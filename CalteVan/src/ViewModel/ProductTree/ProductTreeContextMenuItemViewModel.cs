/*
 * View model for one entry in a product tree context menu, which is either an action item with a
 * header or a separator. The parameterless constructor, also reached through CreateSeparator,
 * marks the item as a separator. Each property setter goes through the base class's SetProperty
 * with the property's name. The two header helpers rebuild Header, appending counts in
 * parentheses.
 */
using CalteVan.UIResources;
using System.Windows.Input;

namespace CalteVan.ViewModel.ProductTree
{
    public class ProductTreeContextMenuItemViewModel : BindableBase
    {
        /// <summary>
        /// Assigns the backing fields directly rather than through the setters. Enabled and visible
        /// start true from their field initializers.
        /// </summary>
        public ProductTreeContextMenuItemViewModel(ProductTreeContextMenuAction action, string header)
        {
            this._action = action;
            this._header = header;
        }

        /// <summary>
        /// A separator keeps a null header and the default Action value.
        /// </summary>
        public ProductTreeContextMenuItemViewModel()
        {
            this._isSeparator = true;
        }

        private string _header;

        /// <summary>
        /// Items start enabled and visible unless a caller turns them off.
        /// </summary>
        private bool _isEnabled = true;

        private bool _isChecked;

        private bool _isCheckable;

        private bool _isVisible = true;

        private bool _isSeparator;

        private string _toolTip;

        private ICommand _command;

        private object _commandParameter;

        private ProductTreeContextMenuAction _action;

        private object _icon;

        public object Icon
        {
            get => this._icon;
            // The name is passed as a literal string, so it must be updated by hand if the
            // property is renamed.
            set => this.SetProperty(ref this._icon, value, "Icon");
        }

        public ProductTreeContextMenuAction Action
        {
            get => this._action;
            set => this.SetProperty(ref this._action, value, "Action");
        }

        public string Header
        {
            get => this._header;
            set => this.SetProperty(ref this._header, value, "Header");
        }

        public bool IsEnabled
        {
            get => this._isEnabled;
            set => this.SetProperty(ref this._isEnabled, value, "IsEnabled");
        }

        public bool IsVisible
        {
            get => this._isVisible;
            set => this.SetProperty(ref this._isVisible, value, "IsVisible");
        }

        public bool IsCheckable
        {
            get => this._isCheckable;
            set => this.SetProperty(ref this._isCheckable, value, "IsCheckable");
        }

        public bool IsChecked
        {
            get => this._isChecked;
            set => this.SetProperty(ref this._isChecked, value, "IsChecked");
        }

        public bool IsSeparator
        {
            get => this._isSeparator;
            set => this.SetProperty(ref this._isSeparator, value, "IsSeparator");
        }

        public string ToolTip
        {
            get => this._toolTip;
            set => this.SetProperty(ref this._toolTip, value, "ToolTip");
        }

        public ICommand Command
        {
            get => this._command;
            set => this.SetProperty(ref this._command, value, "Command");
        }

        public object CommandParameter
        {
            get => this._commandParameter;
            set => this.SetProperty(ref this._commandParameter, value, "CommandParameter");
        }

        /// <summary>
        /// A count of zero or less leaves the bare header. For example, "Open" with 3 becomes "Open
        /// (3)", and "Open" with 0 stays "Open".
        /// </summary>
        public void SetHeaderWithCount(string baseHeader, int count)
        {
            this.Header = count > 0 ? $"{baseHeader} ({count})" : baseHeader;
        }

        /// <summary>
        /// Only the sum decides whether counts are shown. For example, 2 and 0 give "X (2-0)",
        /// while 0 and 0 give "X".
        /// </summary>
        public void SetHeaderWithDualCount(string baseHeader, int count1, int count2)
        {
            int total = count1 + count2;
            this.Header = total > 0 ? $"{baseHeader} ({count1}-{count2})" : baseHeader;
        }

        public static ProductTreeContextMenuItemViewModel CreateSeparator()
        {
            return new ProductTreeContextMenuItemViewModel();
        }
    }
}
