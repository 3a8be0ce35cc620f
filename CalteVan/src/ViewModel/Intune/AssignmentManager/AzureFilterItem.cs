/*
 * Holds one device filter as a bindable, selectable row for the filter picker. Each property
 * stores into its backing field through SetProperty from NotifyDataErrorInfoBase, so bound views
 * can observe changes. FilterEditorViewModel fills one item per filter from an AzureFilterObject
 * and later copies the same fields back out for the chosen item.
 */
using AlroRex.Intune;
using TordeNia.Intune;
using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;
using System;

namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    public class AzureFilterItem : NotifyDataErrorInfoBase, ISelectable
    {
        #region Backing Fields
        private string _id;
        private string _displayName;
        private string _description;
        private string _platform;
        private string _rule;
        private DateTime _createdDateTime;
        /// <summary>
        /// Keeps the platform value as received, null included, so it can be copied back unchanged;
        /// Platform holds only display text, which the loader sets to "Unknown" when this is null.
        /// </summary>
        private AzureFilterObject.DevicePlatformType? _platformEnum;
        private bool _isSelected;
        #endregion

        #region Properties
        public string Id
        {
            get => _id;
            set => SetProperty(ref _id, value);
        }

        public string DisplayName
        {
            get => _displayName;
            set => SetProperty(ref _displayName, value);
        }

        public string Description
        {
            get => _description;
            set => SetProperty(ref _description, value);
        }

        public string Platform
        {
            get => _platform;
            set => SetProperty(ref _platform, value);
        }

        public AzureFilterObject.DevicePlatformType? PlatformEnum
        {
            get => _platformEnum;
            set => SetProperty(ref _platformEnum, value);
        }

        public string Rule
        {
            get => _rule;
            set => SetProperty(ref _rule, value);
        }

        public DateTime CreatedDateTime
        {
            get => _createdDateTime;
            set => SetProperty(ref _createdDateTime, value);
        }

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
        #endregion
    }
}
