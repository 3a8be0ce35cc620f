using System;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.ConfigurationWizard
{
    public sealed class ConfigurationWizardQuickFlagCallbacks
    {
        public Func<bool> ReadIsFeatured { get; set; }

        public Action ToggleFeaturedApp { get; set; }

        public Func<bool> ReadExcludedFromAutoEnroll { get; set; }

        public Action ToggleAutoEnroll { get; set; }

        public Func<bool> ReadMetadataOnly { get; set; }

        public Action<bool> SetMetadataOnly { get; set; }

        public Func<bool> ReadRecreateDetection { get; set; }

        public Func<Task> ToggleRecreateDetection { get; set; }

        /// <summary>
        /// Factory for the dedicated pause child VM owned by the Application Properties
        /// section of the General tab. Null when the caller has no pause view model to supply.
        /// </summary>
        public Func<ProductPauseViewModel> CreatePauseViewModel { get; set; }

        /// <summary>
        /// Saves the product or configuration first when the pause edit needs it; true when the
        /// target is saved. Null commits the pause edit at once.
        /// </summary>
        public Func<Task<bool>> EnsurePauseTargetSavedAsync { get; set; }

        /// <summary>
        /// True when the pause setting only takes effect on Save; also makes the Pause
        /// section visible when no pause view model is supplied.
        /// </summary>
        public bool IsPauseDeferredUntilSaved { get; set; }

        public Func<bool> ReadRepublish { get; set; }

        public Func<Task> ToggleRepublish { get; set; }

        public Func<bool> ReadPublishNow { get; set; }

        public Func<Task> TogglePublishNow { get; set; }

        public bool IsProductFlagsAvailable { get; set; }
    }
}
