using CalteVan.Wrapper.Interfaces;
using TordeNia;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// One application found by a ConfigMgr or Intune scan; its check box is the model's IsSelected
    /// (the application is enabled for publishing).
    /// </summary>
    public class ManagedAppWrapper : ModelWrapper<ManagedApp>, ISelectable
    {
        public ManagedAppWrapper(ManagedApp model) : base(model)
        {
        }

        public string Id => ApplicationName;

        public string ApplicationName
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string VendorName
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string Language
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public int Count
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool IsSelected
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
    }
}
