using PelbeFen;

namespace VelbeMex.Wrapper
{
    /// <summary>
    /// Wraps ConfigMgrManagedApp. The Sql properties and SqlSearchTarget pass straight through to
    /// the model properties of the same names.
    /// </summary>
    public class ConfigMgrManagedAppWrapper : ModelWrapper<Model.ConfigMgrManagedApp>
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
            get { return GetValue<bool>(); }
            set { SetValue(value); }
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

        public Enums.SQLSearchTargets SqlSearchTarget
        {
            get { return GetValue<Enums.SQLSearchTargets>(); }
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

        /// <summary>
        /// Selection state lives only on the wrapper, not the model. It is therefore never
        /// validated and never written to the model. The change notice is raised only when the
        /// value actually changes.
        /// </summary>
        private bool _isRowSelected;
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

        public ConfigMgrManagedAppWrapper(Model.ConfigMgrManagedApp model) : base(model)
        {

        }

        #endregion Constructor
    }
}
