using System.Collections.Generic;
using TordeNia.Intune;

namespace CalteVan.Wrapper.Intune
{
    /// <summary>
    /// Bindable wrapper over a tenant's Intune publishing options. Signing detection scripts needs
    /// a code signing certificate, as PublishingOptions.IsProperlyConfigured says.
    /// </summary>
    public class PublishingOptionsWrapper : ModelWrapper<PublishingOptions>
    {
        public PublishingOptionsWrapper(PublishingOptions model) : base(model)
        {
        }

        public bool AllowAvailableUninstall
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool UpdateEspAssociation
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyAssignments
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyRequirements
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool DeleteAssignments
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool UpdateAppDependencies
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyAssignmentsApplications
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyAssignmentsUpdates
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyRequirementsApplications
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyRequirementsUpdates
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool DeleteAssignmentsApplications
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool DeleteAssignmentsUpdates
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyDependenciesApplications
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool CopyDependenciesUpdates
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public bool DeleteApplications
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int ApplicationRetentionRange
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool DeleteUpdates
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int UpdateRetentionRange
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool DelayApplications
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int ApplicationDelayRange
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public bool DelayUpdates
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int UpdateDelayRange
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public int? MaxRunTime
        {
            get => GetValue<int?>();
            set => SetValue(value);
        }

        public bool SignDetectionScripts
        {
            get => GetValue<bool>();
            set
            {
                SetValue(value);
                Revalidate(nameof(CodeSigningCertificateThumbprint));
            }
        }

        public string CodeSigningCertificateThumbprint
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string CodeSigningCertificateStoreName
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            if (propertyName == nameof(CodeSigningCertificateThumbprint)
                && SignDetectionScripts
                && string.IsNullOrWhiteSpace(CodeSigningCertificateThumbprint))
            {
                yield return "Please select a code signing certificate";
            }
        }
    }
}
