using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.CompilerServices;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// Base for the wrappers. Properties are looked up on T by the calling member's name, and every
    /// set is validated against T's data annotations and the wrapper's own rules.
    /// </summary>
    public class ModelWrapper<T> : NotifyDataErrorInfoBase
    {
        public ModelWrapper(T model)
        {
            Model = model;
        }

        public T Model { get; }

        /// <summary>
        /// A copy of the model with the wrapper's edits, for a caller that keeps the result apart
        /// from the wrapped instance.
        /// </summary>
        public T CloneModel()
        {
            return Model is evlaDex.Shared.Models.Model<T> model ? model.Clone() : Model;
        }

        /// <summary>
        /// Copies every writable property of the source onto the model and notifies for each.
        /// </summary>
        public virtual void LoadFrom(T sourceModel)
        {
            if (sourceModel == null)
                return;

            foreach (var property in typeof(T).GetProperties())
            {
                if (property.CanRead && property.CanWrite && property.GetIndexParameters().Length == 0)
                {
                    property.SetValue(Model, property.GetValue(sourceModel));
                    RaisePropertyChanged(property.Name);
                }
            }
        }

        protected virtual TValue GetValue<TValue>([CallerMemberName] string propertyName = null)
        {
            return (TValue)typeof(T).GetProperty(propertyName).GetValue(Model);
        }

        /// <summary>
        /// Null means the wrapper has no custom rules.
        /// </summary>
        protected virtual IEnumerable<string> ValidateProperty(string propertyName)
        {
            return null;
        }

        /// <summary>
        /// The model is written before notifying and validating, so getters used during validation
        /// read the new value.
        /// </summary>
        protected virtual void SetValue<TValue>(TValue value, [CallerMemberName] string propertyName = null)
        {
            typeof(T).GetProperty(propertyName).SetValue(Model, value);
            RaisePropertyChanged(propertyName);
            ValidatePropertyInternal(propertyName, value);
        }

        /// <summary>
        /// Replaces the property's errors with a fresh run of the wrapper's own rules, for a
        /// property whose rule depends on another one that just changed.
        /// </summary>
        protected void Revalidate(string propertyName)
        {
            ClearErrors(propertyName);
            AddCustomErrors(propertyName);
        }

        private void ValidatePropertyInternal(string propertyName, object currentValue)
        {
            ClearErrors(propertyName);

            var results = new List<ValidationResult>();
            var context = new ValidationContext(Model) { MemberName = propertyName };
            Validator.TryValidateProperty(currentValue, context, results);
            foreach (var result in results)
            {
                AddError(propertyName, result.ErrorMessage);
            }

            AddCustomErrors(propertyName);
        }

        private void AddCustomErrors(string propertyName)
        {
            var errors = ValidateProperty(propertyName);
            if (errors != null)
            {
                foreach (var error in errors)
                {
                    AddError(propertyName, error);
                }
            }
        }
    }
}
