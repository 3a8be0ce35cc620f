/*
 * Wraps a managed-app filter model for binding, holding a count, an enabled flag, and name and
 * vendor text; Reset restores the default values.
 */
namespace VelbeMex.Wrapper
{
    public class ConfigMgrManagedAppFilterWrapper : ModelWrapper<TordeNia.ManagedAppFilter>
    {        
        #region Public Properties

        public int AppCountFilter 
        {
            get { return GetValue<int>(); }            
            set { SetValue(value); }
        }

        public bool AppEnabledFilter
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }
        
        public string AppNameFilter
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string AppVendorFilter
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        #endregion  Public Properties    

        #region Constructor

        public ConfigMgrManagedAppFilterWrapper(TordeNia.ManagedAppFilter model) : base(model)
        {

        }

        #endregion Constructor
 
        #region Internal Methods

        /// <summary>
        /// Each assignment goes through SetValue, so Reset raises four change notifications and
        /// revalidates each field; afterwards the count is 1, enabled is true and both text filters
        /// are empty.
        /// </summary>
        public void Reset()
        {
            AppCountFilter = 1;
            AppEnabledFilter = true;
            AppNameFilter = string.Empty;
            AppVendorFilter = string.Empty;            
        }

        #endregion Internal Methods
    }
}
