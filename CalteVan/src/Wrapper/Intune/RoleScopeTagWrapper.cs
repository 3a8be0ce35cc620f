/*
 * Wraps a RoleScopeTag model for data binding. Description, display name and id are read and
 * written through the base class's name-keyed GetValue and SetValue, while the two selection flags
 * live only in wrapper fields and are set through SetProperty.
 */
using TordeNia.Intune;
using CyraTia;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.Intune
{
	public class RoleScopeTagWrapper : ModelWrapper<RoleScopeTag>, ISelectable
	{
        #region Constructors

        public RoleScopeTagWrapper(RoleScopeTag model) : base(model)
        {
            
        }

        #endregion

        #region Public Properties

        public string description
		{
			get { return GetValue<string>(nameof(description)); }
			set { SetValue(value, nameof(description)); }
		}

		public string displayName
		{
			get { return GetValue<string>(nameof(displayName)); }
			set { SetValue(value, nameof(displayName)); }
		}

		/// <summary>
		/// The model key here is lowercase "id", so nameof(Id) cannot be used as it is for the
		/// other two properties.
		/// </summary>
		public string Id
		{
			get { return GetValue<string>("id"); }
			set { SetValue(value, "id"); }
		}

        #endregion

        #region Private Properties

        private bool _isRowSelected;
        public bool IsRowSelected
        {
            get { return _isRowSelected; }
            set { SetProperty(ref _isRowSelected, value); }
        }

        private bool _isSelected;
        public bool IsSelected
        {
            get { return _isSelected; }
            set { SetProperty(ref _isSelected, value); }
        }

        #endregion
    }
}
