/*
 * Wraps an SmsSecuredCategory model: the category fields are read and written through the base
 * class's GetValue and SetValue, keyed by name, while the two selection flags live only in this
 * wrapper.
 */
using System.ComponentModel;
using TordeNia.ConfigMgr;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper
{
    public class SmsSecuredCategoryWrapper : ModelWrapper<SmsSecuredCategory>, ISelectable, INotifyPropertyChanged
    {
        public SmsSecuredCategoryWrapper(SmsSecuredCategory model) : base(model)
        {
        }

        public string CategoryDescription
        {
            get => GetValue<string>(nameof(CategoryDescription));
            set => SetValue(value, nameof(CategoryDescription));
        }

        public string Id
        {
            // The key is "CategoryId", not the property's own name, so renaming Id leaves the
            // model value it maps to unchanged.
            get => GetValue<string>("CategoryId");
            set => SetValue(value, "CategoryId");
        }

        public string CategoryName
        {
            get => GetValue<string>(nameof(CategoryName));
            set => SetValue(value, nameof(CategoryName));
        }

        /// <summary>
        /// Row selection is kept in this field rather than on the model, so it stays with the
        /// wrapper instance.
        /// </summary>
        private bool _isRowSelected;

        public bool IsRowSelected
        {
            get => _isRowSelected;
            set => SetProperty(ref _isRowSelected, value, nameof(IsRowSelected));
        }

        private bool _isSelected;

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value, nameof(IsSelected));
        }

        public int NumberOfAdmins
        {
            get => GetValue<int>(nameof(NumberOfAdmins));
            set => SetValue(value, nameof(NumberOfAdmins));
        }
        
        public int NumberOfObjects
        {
            get => GetValue<int>(nameof(NumberOfObjects));
            set => SetValue(value, nameof(NumberOfObjects));
        }
    }
}
