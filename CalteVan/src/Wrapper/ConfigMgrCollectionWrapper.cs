using CalteVan.Wrapper.Interfaces;
using TordeNia.ConfigMgr;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// One row of the device collection picker; its Id is the collection's id.
    /// </summary>
    public class ConfigMgrCollectionWrapper : ModelWrapper<ConfigMgrCollection>, ISelectable
    {
        private bool _isSelected;

        public ConfigMgrCollectionWrapper(ConfigMgrCollection model) : base(model)
        {
        }

        public string Id => Model.CollectionID;

        public string CollectionID => Model.CollectionID;

        public string CollectionName => Model.CollectionName;

        public int MemberCount => Model.MemberCount;

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
    }
}
