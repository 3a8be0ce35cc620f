/*
 * Represents one directory group as a selectable, bindable row with its identity, name,
 * description, creation time and group type. Every setter goes through SetProperty from
 * ViewModelBase so bound views can react to changes, and IsSelected satisfies ISelectable for
 * picker-style lists. Nothing here fetches or validates data; whoever creates the row fills its
 * properties.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    public class AzureGroupItemViewModel : ViewModelBase, Wrapper.Interfaces.ISelectable, INotifyPropertyChanged
    {

        #region Backing Fields
        private bool _isSelected;
        private string _id;
        private string _displayName;
        private string _description;
        private DateTime _createdDateTime;
        /// <summary>
        /// Kept as free text rather than an enum, so any value the caller supplies is accepted.
        /// </summary>
        private string _groupType;
        #endregion

        #region Properties
        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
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
        public DateTime CreatedDateTime
        {
            get => _createdDateTime;
            set => SetProperty(ref _createdDateTime, value);
        }
        public string GroupType
        {
            get => _groupType;
            set => SetProperty(ref _groupType, value);
        }
        #endregion
    }
}
