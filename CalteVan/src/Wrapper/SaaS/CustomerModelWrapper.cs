using AlroRex.Cloud.Api.Geo;
using CalteVan.Wrapper.Interfaces;
using System;

namespace CalteVan.Wrapper.SaaS
{
    /// <summary>
    /// Represents a wrapper class for the CustomerModel, providing additional properties and functionality
    /// for user interface interactions.
    /// </summary>
    /// <remarks>
    /// This class extends the ModelWrapper class for the CustomerModel and implements the ISelectable interface
    /// to enable tracking of selection and activation states in UI components.
    /// </remarks>
    public class CustomerModelWrapper: ModelWrapper<CustomerModel>, ISelectable
    {
        private bool _isRowSelected;
        private bool _isSelected;
        private Guid _regionId;
        private string _regionName;

        public CustomerModelWrapper(CustomerModel model) : base(model)
        {
        }
        public  string Country
        {
            get => GetValue<string>("Country");
            set => SetValue(value, "Country");
        }

        public string Id
        {
            // Stored as a Guid in the model and exposed as its default string form.
            get => GetValue<Guid>("CustomerId").ToString();
            set
            {
                // Null or malformed text throws ArgumentException and leaves the stored id
                // unchanged.
                if (Guid.TryParse(value, out var guid))
                {
                    SetValue(guid, "CustomerId");
                    RaisePropertyChanged(nameof(Id)); // Notify UI of change
                }
                else
                {
                    throw new ArgumentException("Invalid GUID format: " + value, nameof(value));
                }
            }
        }
        
        /// <summary>
        /// Row highlight and checkbox selection are kept as independent flags.
        /// </summary>
        public bool IsRowSelected
        {
            get => _isRowSelected;
            set => SetProperty(ref _isRowSelected, value);
        }
        
        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }

        public  string Name
        {
            get => GetValue<string>("Name");
            set => SetValue(value, "Name");
        }

        /// <summary>
        /// Region fields live only in the wrapper and are not written to the model.
        /// </summary>
        public Guid RegionId
        {
            get => _regionId;
            set => SetProperty(ref _regionId, value);
        }


        public  string RegionName
        {
            get => _regionName;
            set => SetProperty(ref _regionName, value);
        }
    }
}
