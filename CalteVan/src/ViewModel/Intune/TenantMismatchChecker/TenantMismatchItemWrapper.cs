/*
 * Exposes one tenant mismatch record for display and selection. Each data property reads and
 * writes through the base wrapper's GetValue and SetValue, keyed by the property's own name.
 * Selection state is held only in this wrapper. A readable description is rebuilt on every read
 * from the mismatch kind and the two tenant names.
 */
using TordeNia.Intune;
using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;
using System;

namespace CalteVan.ViewModel.Intune.TenantMismatchChecker
{
    public class TenantMismatchItemWrapper : ModelWrapper<TenantMismatchItem>, ISelectable
    {
        private bool _isSelected;

        public TenantMismatchItemWrapper(TenantMismatchItem model) : base(model)
        {
        }

        /// <summary>
        /// Id has no storage of its own; it returns the current Win32AppId, so changing that
        /// property also changes Id.
        /// </summary>
        public string Id => Win32AppId;

        public string Win32AppId
        {
            get => GetValue<string>(nameof(Win32AppId));
            set => SetValue(value, nameof(Win32AppId));
        }

        public string DisplayName
        {
            get => GetValue<string>(nameof(DisplayName));
            set => SetValue(value, nameof(DisplayName));
        }

        public string ExpectedTenant
        {
            get => GetValue<string>(nameof(ExpectedTenant));
            set => SetValue(value, nameof(ExpectedTenant));
        }

        public string ActualTenant
        {
            get => GetValue<string>(nameof(ActualTenant));
            set => SetValue(value, nameof(ActualTenant));
        }

        public MismatchType MismatchType
        {
            get => GetValue<MismatchType>(nameof(MismatchType));
            set => SetValue(value, nameof(MismatchType));
        }

        public DateTime? LastPublishedDate
        {
            get => GetValue<DateTime?>(nameof(LastPublishedDate));
            set => SetValue(value, nameof(LastPublishedDate));
        }

        public string Operation
        {
            get => GetValue<string>(nameof(Operation));
            set => SetValue(value, nameof(Operation));
        }

        public string Version
        {
            get => GetValue<string>(nameof(Version));
            set => SetValue(value, nameof(Version));
        }

        public int AssignmentCount
        {
            get => GetValue<int>(nameof(AssignmentCount));
            set => SetValue(value, nameof(AssignmentCount));
        }

        public bool HasAllUsersAssignment
        {
            get => GetValue<bool>(nameof(HasAllUsersAssignment));
            set => SetValue(value, nameof(HasAllUsersAssignment));
        }

        public bool HasAllDevicesAssignment
        {
            get => GetValue<bool>(nameof(HasAllDevicesAssignment));
            set => SetValue(value, nameof(HasAllDevicesAssignment));
        }

        /// <summary>
        /// Selection is kept in _isSelected and set through SetProperty on that field, rather than
        /// through the name-keyed GetValue and SetValue pair used by the other properties.
        /// </summary>
        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }

        /// <summary>
        /// Each case reads only the tenant names it needs: NotFound uses ExpectedTenant, and
        /// NotInHistory uses ActualTenant. For example, FoundInWrongTenant with ExpectedTenant 'A'
        /// and ActualTenant 'B' gives "Application expected in 'A' but found in 'B'". Any other
        /// MismatchType value falls through to "Unknown mismatch".
        /// </summary>
        public string MismatchDescription => MismatchType switch
        {
            MismatchType.NotFound => $"Application published to '{ExpectedTenant}' but not found in that tenant",
            MismatchType.FoundInWrongTenant => $"Application expected in '{ExpectedTenant}' but found in '{ActualTenant}'",
            MismatchType.NotInHistory => $"Application exists in '{ActualTenant}' but has no publishing history",
            _ => "Unknown mismatch"
        };
    }
}
