/*
 * Wraps a managed app model for a selectable row. Most properties pass through to the model
 * property of the same name, IsAlreadyEnabled maps to a differently named model property, and the
 * row-selection flag lives only in the wrapper.
 */
using PelbeFen;

namespace VelbeMex.Wrapper
{
    public class ConfigMgrManagedAppWrapper : ModelWrapper<TordeNia.ManagedApp>
    {
        #region Public Properties

        public string ApplicationName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public int Count
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public bool IsAlreadyEnabled
        {
            // Without the explicit name, reflection would look for a model property named
            // IsAlreadyEnabled; with it, it uses IsSelected. The notification and validation from
            // SetValue therefore carry the name IsSelected, and the OnPropertyChanged call after
            // it raises a further notification.
            get { return GetValue<bool>(nameof(TordeNia.ManagedApp.IsSelected)); }
            set { SetValue(value, nameof(TordeNia.ManagedApp.IsSelected)); OnPropertyChanged(); }
        }

        public string SqlExcludeFilter
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SqlIncludeFilter
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets SqlSearchTarget
        {
            get { return GetValue<evlaDex.Shared.Enums.ScriptRunnerEnums.SQLSearchTargets>(); }
            set { SetValue(value); }
        }

        public string SqlVersionInclude
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string VendorName
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        #endregion Public Properties        

        private bool _isRowSelected;
        /// <summary>
        /// Not backed by the model, so changing it never touches the model or runs validation; it
        /// notifies only when the value actually changes.
        /// </summary>
        public bool IsRowSelected
        {
            get { return _isRowSelected; }
            set
            {
                if (_isRowSelected != value)
                {
                    _isRowSelected = value;
                    this.OnPropertyChanged(nameof(IsRowSelected));
                }
            }
        }

        #region Constructor

        public ConfigMgrManagedAppWrapper(TordeNia.ManagedApp model) : base(model)
        {

        }

        #endregion Constructor
    }
}
