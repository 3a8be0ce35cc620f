using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using CalteVan.UIResources;

namespace CalteVan.Wrapper
{
    public class NotifyDataErrorInfoBase : BindableBase, INotifyDataErrorInfo
    {
        /// <summary>
        /// Keys are added only together with a first message and removed whole by ClearErrors, so a
        /// key present here always holds at least one message and HasErrors can simply test for any
        /// key.
        /// </summary>
        private Dictionary<string, List<string>> _errorsByPropertyName = new Dictionary<string, List<string>>();

        public event EventHandler<DataErrorsChangedEventArgs>? ErrorsChanged;

        public bool HasErrors => _errorsByPropertyName.Any();

        /// <summary>
        /// Provides a collection of all current error messages.
        /// </summary>
        public IEnumerable<string> ErrorsCollection
        {
            get { return _errorsByPropertyName.Values.SelectMany(errors => errors); }
        }

        /// <summary>
        /// Adds an error to the list of errors for a specific property and notifies the UI of the error state change.
        /// </summary>
        /// <param name="propertyName">The name of the property that has an error.</param>
        /// <param name="error">The error message to add.</param>
        protected void AddError(string propertyName, string error)
        {
            if (!_errorsByPropertyName.ContainsKey(propertyName))
            {
                _errorsByPropertyName[propertyName] = new List<string>();
            }
            // A message already recorded for the property is ignored and raises no notification,
            // so re-validating the same bad value does not make the view re-read errors.
            if (!_errorsByPropertyName[propertyName].Contains(error))
            {
                _errorsByPropertyName[propertyName].Add(error);
                OnErrorsChanged(propertyName);
            }
        }

        /// <summary>
        /// Clears all errors for a specific property and notifies the UI of the error state change.
        /// </summary>
        /// <param name="propertyName">The name of the property for which errors should be cleared.</param>
        protected void ClearErrors(string propertyName)
        {
            if (_errorsByPropertyName.ContainsKey(propertyName))
            {
                // The whole key is removed rather than its list emptied; an empty list left behind
                // would keep HasErrors true.
                _errorsByPropertyName.Remove(propertyName);
                OnErrorsChanged(propertyName);
            }
        }

        /// <summary>
        /// Notifies the UI that the error collection has changed for a specific property.
        /// </summary>
        /// <param name="propertyName">The name of the property whose error state has changed.</param>
        protected virtual void OnErrorsChanged(string propertyName)
        {
            ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(propertyName));
            // HasErrors and ErrorsCollection are computed, so bindings to them only update when
            // PropertyChanged is raised for them here.
            RaisePropertyChanged("HasErrors");
            RaisePropertyChanged("ErrorsCollection");
        }

        /// <summary>
        /// Retrieves the list of errors for a specific property.
        /// </summary>
        /// <param name="propertyName">The name of the property for which errors are requested. If null or empty, null is returned.</param>
        /// <returns>An enumerable collection of error messages, or null when the property has none.</returns>
        public System.Collections.IEnumerable GetErrors(string propertyName)
        {
            if (string.IsNullOrEmpty(propertyName))
            {
                // Entity-level errors are never reported; errors exist only per property.
                return null;
            }
            if (!_errorsByPropertyName.ContainsKey(propertyName))
            {
                return null;
            }

            return _errorsByPropertyName[propertyName];
        }

        /// <summary>
        /// Retrieves all errors for all properties.
        /// </summary>
        /// <returns>A dictionary containing property names as keys and their corresponding error lists as values.</returns>
        public Dictionary<string, List<string>> GetAllErrors()
        {
            // This is the live dictionary, not a copy, so it reflects later AddError and
            // ClearErrors calls.
            return _errorsByPropertyName;
        }
    }
}
