using CalteVan.Wrapper.Interfaces;
using PelbeFen;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// One row of the applicable-architecture picker: an architecture, or an OS requirement, that
    /// the application's requirements may include. A read-only row can't be changed by the user.
    /// </summary>
    public class ApplicableArchitectureWrapper : ModelWrapper<ApplicableArchitectures>, ISelectable
    {
        private bool _isSelected;
        private bool _isReadOnly;

        public ApplicableArchitectureWrapper(ApplicableArchitectures model) : base(model)
        {
        }

        public string Id => SupportedArchitectures != ApplicationRequirementArchitecture.None ? Architecture : OSRequirementDisplay;

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }

        public bool IsReadOnly
        {
            get => _isReadOnly;
            set => SetProperty(ref _isReadOnly, value);
        }

        public ApplicationRequirementArchitecture SupportedArchitectures => Model.SupportedArchitectures;

        public OSRequirement OSRequirement => Model.OSRequirement;

        /// <summary>The architecture's name (x86, x64, ...); empty for an OS requirement row.</summary>
        public string Architecture =>
            SupportedArchitectures == ApplicationRequirementArchitecture.None ? string.Empty : SupportedArchitectures.ToString();

        /// <summary>The OS requirement's name; empty for an architecture row.</summary>
        public string OSRequirementDisplay =>
            OSRequirement == 0 ? string.Empty : OSRequirement.ToString();

        /// <summary>What the picker's Requirement column shows: the architecture's description, or the OS requirement.</summary>
        public string RequirementDisplay =>
            SupportedArchitectures == ApplicationRequirementArchitecture.None ? OSRequirementDisplay : SupportedArchitectures.GetDescription();
    }
}
