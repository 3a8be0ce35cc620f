/*
 * Base for binding wrappers: derived properties read and write the wrapped model's property of the
 * same name by reflection. Every set writes the model, raises a change notification, then rebuilds
 * that property's errors. The errors come from data annotations on the model plus any rules a
 * subclass returns from ValidateProperty.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.CompilerServices;

namespace VelbeMex.Wrapper
{
    public class ModelWrapper<T> : NotifyDataErrorInfoBase
    {
        #region Public Properties

        public T Model { get; }

        #endregion Public Properties

        #region ValidateProperty

        private void ValidateCustomErrors(string propertyName)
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

        private void ValidateDataAnnotations(string propertyName, object currentValue)
        {
            var results = new List<ValidationResult>();
            // The context points at the model, so the attributes checked are those on the model
            // property named by MemberName, tested against the new value.
            var context = new ValidationContext(Model)
            {
                MemberName = propertyName
            };
            Validator.TryValidateProperty(currentValue, context, results);

            foreach (var result in results)
            {
                AddError(propertyName, result.ErrorMessage);
            }
        }

        private void ValidatePropertyInternal(string propertyName, object currentValue)
        {
            // Errors are cleared first, so a value that now passes loses the messages left by an
            // earlier failing value.
            this.ClearErrors(propertyName);
            ValidateDataAnnotations(propertyName, currentValue);
            ValidateCustomErrors(propertyName);
        }

        #endregion ValidateProperty

        #region Constructor

        public ModelWrapper(T model)
        {
            Model = model;
        }

        #endregion Constructor

        #region Protected Methods

        protected virtual TValue GetValue<TValue>([CallerMemberName] string propertyName = null)
        {
            // CallerMemberName supplies the calling property's name; if the model has no property
            // by that name, GetProperty returns null and the call throws.
            return (TValue)typeof(T).GetProperty(propertyName).GetValue(Model);
        }

        protected virtual IEnumerable<string> ValidateProperty(string propertyName)
        {
            return null;
        }

        protected virtual void SetValue<TValue>(TValue value, [CallerMemberName] string propertyName = null)
        {
            // The model is written before validation, so custom rules that read other properties
            // see the new value.
            typeof(T).GetProperty(propertyName).SetValue(Model, value);
            OnPropertyChanged(propertyName);
            ValidatePropertyInternal(propertyName, value);
        }
        #endregion Protected Methods
    }
}
