/*
 * Exposes an enrollment configuration model as bindable properties: each model-backed property
 * reads and writes through the base class's GetValue and SetValue, while the two selection flags
 * live only in this wrapper and change through SetProperty. AppCount is computed on each read from
 * selectedMobileAppIds and holds no state of its own.
 */
using TordeNia.Intune;
using CalteVan.Wrapper.Interfaces;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace CalteVan.Wrapper.Intune
{
    public class DeviceEnrollmentConfigurationWrapper : ModelWrapper<DeviceEnrollmentConfiguration>, ISelectable, INotifyPropertyChanged
    {
        public DeviceEnrollmentConfigurationWrapper(DeviceEnrollmentConfiguration model) : base(model) { }
        public bool allowDeviceResetOnInstallFailure { get => GetValue<bool>(); set => SetValue(value); }
        public bool allowDeviceUseOnInstallFailure { get => GetValue<bool>(); set => SetValue(value); }
        public bool allowLogCollectionOnInstallFailure { get => GetValue<bool>(); set => SetValue(value); }
        /// <summary>
        /// Recounted on every read, so with three ids in selectedMobileAppIds it returns 3.
        /// </summary>
        public int AppCount => selectedMobileAppIds.Count;
        public bool blockDeviceSetupRetryByUser { get => GetValue<bool>(); set => SetValue(value); }
        public DateTime createdDateTime { get => GetValue<DateTime>(); set => SetValue(value); }
        public string customErrorMessage { get => GetValue<string>(); set => SetValue(value); }
        public string description { get => GetValue<string>(); set => SetValue(value); }
        public bool disableUserStatusTrackingAfterFirstUser { get => GetValue<bool>(); set => SetValue(value); }
        public string displayName { get => GetValue<string>(); set => SetValue(value); }
        /// <summary>
        /// Unlike the other model-backed properties, this one passes the key "id" explicitly to
        /// both GetValue and SetValue instead of leaving the key to the base class's default.
        /// </summary>
        public string Id { get => GetValue<string>("id"); set => SetValue(value, "id"); }
        public int installProgressTimeoutInMinutes { get => GetValue<int>(); set => SetValue(value); }
        /// <summary>
        /// Selection state is kept in wrapper fields, not in the model, so it is never written into
        /// the DeviceEnrollmentConfiguration.
        /// </summary>
        private bool _isRowSelected;
        public bool IsRowSelected
        {
            get { return _isRowSelected; }
            set
            {
                SetProperty(ref _isRowSelected, value);
            }
        }
        private bool _isSelected;
        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                SetProperty(ref _isSelected, value);
            }
        }
        public DateTime lastModifiedDateTime { get => GetValue<DateTime>(); set => SetValue(value); }
        public int priority { get => GetValue<int>(); set => SetValue(value); }
        /// <summary>
        /// Read back through GetValue&lt;List&lt;string&gt;&gt;, although the property is typed as
        /// ICollection&lt;string&gt;.
        /// </summary>
        public ICollection<string> roleScopeTagIds { get => GetValue<List<string>>(); set => SetValue(value); }
        public ICollection<string> selectedMobileAppIds { get => GetValue<List<string>>(); set => SetValue(value); }
        public bool showInstallationProgress { get => GetValue<bool>(); set => SetValue(value); }
        public bool trackInstallProgressForAutopilotOnly { get => GetValue<bool>(); set => SetValue(value); }
        public int version { get => GetValue<int>(); set => SetValue(value); }
    }
}
