using CalteVan.Wrapper.Interfaces;
using TordeNia.ConfigMgr;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// One row of the distribution point group picker; its Id is the group's id.
    /// </summary>
    public class SmsDistributionPointGroupWrapper : ModelWrapper<SmsDistributionPointGroup>, ISelectable
    {
        private bool _isSelected;

        public SmsDistributionPointGroupWrapper(SmsDistributionPointGroup model) : base(model)
        {
        }

        public string Id => Model.GroupId;

        public string Name => Model.Name;

        public string Description => Model.Description;

        public int MemberCount => Model.MemberCount;

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
    }
}
